' Builds a version 2.00 NF-e cancellation request, signs it, sends it to the cancellation web
' service for the chosen state and environment, and exposes the parsed reply through properties.
' Cancelar runs the whole path: the XML string is written to a file in PastaDestino, NF_Eletronica
' signs that file, the signed file is reloaded into an XmlDocument, a client certificate is chosen
' (A1 file or A3 from the user store), the endpoint is picked and the SOAP call is made. Results
' and errors live in the private fields behind the properties, so a caller reads Cstat, Motivo,
' strAmbiente, MsgRetorno or MsgErro after Cancelar returns.
Imports System.IO

Imports System.Text
Imports System.Xml
Imports System.Web.Services
Imports System.Security.Cryptography.X509Certificates

''' <summary>
''' ClassInterfaceType.None means COM clients reach this class only through INfeCancelamento2, with
''' no generated class interface.
''' </summary>
<System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None)> _
Public Class WS_NfeCancelamento2G
    Implements INfeCancelamento2

    ''' <summary>
    ''' Filled from the reply's cStat only on the success path; no field is reset at the start of
    ''' Cancelar, so a failed call leaves the previous call's values in place.
    ''' </summary>
    Private mvarCstat As String
    ''' <summary>
    ''' Holds the whole reply after it has been rewrapped in a retCancNFe element.
    ''' </summary>
    Private mvarMsgRetorno As String
    ''' <summary>
    ''' Holds tpAmb as returned by the service, not the value that was sent.
    ''' </summary>
    Private mvarAmbiente As String
    ''' <summary>
    ''' Set on every failure path and never cleared on success, so it is only meaningful when
    ''' Cancelar returned False.
    ''' </summary>
    Private mvarMsgErro As String

    Private mvarMotivo As String

    Public Property Motivo() As String Implements INfeCancelamento2.Motivo
        Get
            Motivo = mvarMotivo
        End Get
        Set(value As String)
            mvarMotivo = value
        End Set
    End Property
    Public Property MsgErro() As String Implements INfeCancelamento2.MsgErro
        Get
            MsgErro = mvarMsgErro
        End Get
        Set(value As String)
            mvarMsgErro = value
        End Set
    End Property

    Public Property strAmbiente() As String Implements INfeCancelamento2.strAmbiente
        Get
            strAmbiente = mvarAmbiente
        End Get
        Set(value As String)
            mvarAmbiente = value
        End Set
    End Property

    Public Property MsgRetorno() As String Implements INfeCancelamento2.MsgRetorno
        Get
            MsgRetorno = mvarMsgRetorno
        End Get
        Set(value As String)
            mvarMsgRetorno = value
        End Set
    End Property
    Public Property Cstat() As String Implements INfeCancelamento2.Cstat
        Get
            Cstat = mvarCstat
        End Get
        Set(value As String)
            mvarCstat = value
        End Set
    End Property

    ''' <summary>
    ''' Returns True once a reply has been received and parsed, which does not mean the cancellation
    ''' was accepted; that is carried by Cstat. Contigencia replaces the state endpoint, and
    ''' IDLiberacao is used only by the signing step.
    ''' </summary>
    Public Function Cancelar(ByVal UF As MyEnum.C_UF, ByVal PastaDestino As String, ByVal Ambiente As MyEnum.TP_Ambiente, ByVal ChaveNFe As String, ByVal NAutorizacao As String, ByVal Justificativa As String, ByVal TpCertificado As TipoCertificado, ByVal ArquivoCertificado_A1 As String, ByVal SenhaCertificado_A1 As String, ByVal NomeCertificado_A3 As String, ByVal Contigencia As Boolean, ByVal IDLiberacao As String) As Boolean Implements INfeCancelamento2.Cancelar
        Dim strMsgRetorno As String = ""
        Dim _WSCancelamento As New NFeCancelamento2.NfeCancelamento2
        Dim xmlnfeCancel As String = ""

        Try
            xmlnfeCancel = "<?xml version=""1.0"" encoding=""UTF-8"" ?>"
            xmlnfeCancel += "<cancNFe xmlns=""http://www.portalfiscal.inf.br/nfe"" versao=""2.00"">"
            ' The Id is "ID" followed by the key, so key 123 gives Id="ID123"; signing is asked
            ' for TipoUri.infCanc, the element carrying this Id.
            xmlnfeCancel += "<infCanc Id=""ID" & ChaveNFe & """>"
            ' Concatenating the enum writes its numeric value, not its name.
            xmlnfeCancel += "<tpAmb>" & Ambiente & "</tpAmb>"
            xmlnfeCancel += "<xServ>CANCELAR</xServ>"
            ' The key and protocol number go in unescaped, so callers must pass values that are
            ' already valid XML text.
            xmlnfeCancel += "<chNFe>" & ChaveNFe & "</chNFe>"
            xmlnfeCancel += "<nProt>" & NAutorizacao & "</nProt>"
            ' The justification is escaped, so an & or < in it stays text.
            xmlnfeCancel += "<xJust>" & System.Security.SecurityElement.Escape(Justificativa) & "</xJust>"
            xmlnfeCancel += "</infCanc>"
            xmlnfeCancel += "</cancNFe>"

            'Gravar o arquivo xml em disco
            Dim arquivoXml As String = PastaDestino & "\nfeCancel.xml"

            ' The file name is fixed, so two calls sharing one PastaDestino at the same time would
            ' overwrite each other's request.
            If File.Exists(arquivoXml) Then File.Delete(arquivoXml)
            ' StreamWriter's default encoding is UTF-8, matching the declaration in the first line
            ' of the string.
            Dim sw As Object = New StreamWriter(arquivoXml, False)
            sw.WriteLine(xmlnfeCancel)
            sw.Close()

            'Assina as informações
            Dim objAssinaturaDigital As New NF_Eletronica
            ' The file is read back right after this, so the code relies on Assinar leaving the
            ' signed XML at the same path.
            If objAssinaturaDigital.Assinar(arquivoXml, TipoUri.infCanc, TpCertificado, ArquivoCertificado_A1, SenhaCertificado_A1, NomeCertificado_A3, IDLiberacao) = False Then
                MsgErro = "Falha na Assinatura do Arquivo"
                Return False
            End If

            ' The signed document is loaded from disk and the reader is closed at once, so the
            ' file is not held open during the network call.
            Dim leitor As New XmlTextReader(arquivoXml)
            Dim docCancel As New XmlDocument
            docCancel.Load(leitor)
            leitor.Close()

            ' This certificate authenticates the TLS connection; the signing step already received
            ' its own certificate arguments. For a TpCertificado that is neither A1 nor A3 it
            ' stays an empty certificate.
            Dim certificado As New X509Certificate2
            If TpCertificado = TipoCertificado.A1 Then
                If File.Exists(ArquivoCertificado_A1) = False Then
                    MsgErro = "Arquivo de Certificado não Encontrado (" & ArquivoCertificado_A1 & ")"
                    Return False
                End If
                ' A1 means a certificate file opened with its password.
                certificado = New X509Certificate2(ArquivoCertificado_A1, SenhaCertificado_A1)
            ElseIf TpCertificado = TipoCertificado.A3 Then
                certificado = New X509Certificate2
                Dim store As New X509Store("MY", StoreLocation.CurrentUser)
                store.Open(OpenFlags.OpenExistingOnly)
                Dim Colecao As X509Certificate2Collection = store.Certificates

                ' Keeps only certificates valid at this moment, then only those allowing digital
                ' signature.
                Colecao = Colecao.Find(X509FindType.FindByTimeValid, DateTime.Now, False)
                Dim SmartCards As X509Certificate2Collection = Colecao.Find(X509FindType.FindByKeyUsage, X509KeyUsageFlags.DigitalSignature, False)

                ' An empty name opens a selection dialog, so this path needs an interactive
                ' desktop session.
                If NomeCertificado_A3 = "" Then
                    Dim Scollection As X509Certificate2Collection = X509Certificate2UI.SelectFromCollection(SmartCards, "Certificado(s) Digital(is) disponível(is)", "Selecione o Certificado Digital para uso no Sistema Exemplo" & vbCrLf & _
                                                  "                                                                                Exemplo Sistemas (00) 0000-0000", X509SelectionFlag.SingleSelection)
                    If Scollection.Count = 0 Then
                        certificado.Reset()
                        MsgErro = "Nenhum Certificado foi escolhido"
                        Return False
                    End If
                    certificado = Scollection(0)
                Else
                    ' Otherwise the name must match the full subject distinguished name exactly,
                    ' and the first match is used.
                    Dim filtro As X509Certificate2Collection = SmartCards.Find(X509FindType.FindBySubjectDistinguishedName, NomeCertificado_A3, False)
                    If filtro.Count = 0 Then
                        MsgErro = "O Certificado informado: " & vbCrLf & "**//" & vbCrLf & NomeCertificado_A3 & vbCrLf & "**//" & vbCrLf & "É Inválido"
                        certificado.Reset()
                        Return False
                    End If
                    certificado = filtro(0)
                    store.Close()
                End If
            End If

            '=================================
            If Ambiente = MyEnum.TP_Ambiente.Producao Then
                ' Each state maps to one production endpoint, and several states share the virtual
                ' service; a state not listed leaves the proxy's default Url unchanged.
                If UF = MyEnum.C_UF.AC_SVRS Then _WSCancelamento.Url = "https://nfe.sefazvirtual.rs.gov.br/ws/NfeCancelamento/NfeCancelamento2.asmx"
                If UF = MyEnum.C_UF.AM Then _WSCancelamento.Url = "https://nfe.sefaz.am.gov.br/services2/services/NfeCancelamento2"
                If UF = MyEnum.C_UF.BA Then _WSCancelamento.Url = "https://nfe.sefaz.ba.gov.br/webservices/nfenw/NfeCancelamento2.asmx"
                If UF = MyEnum.C_UF.CE Then _WSCancelamento.Url = "https://nfe.sefaz.ce.gov.br/nfe2/services/NfeCancelamento2"
                If UF = MyEnum.C_UF.DF_SVRS Then _WSCancelamento.Url = "https://nfe.sefazvirtual.rs.gov.br/ws/NfeCancelamento/NfeCancelamento2.asmx"
                If UF = MyEnum.C_UF.ES Then _WSCancelamento.Url = "https://nfe.sefazvirtual.rs.gov.br/ws/NfeCancelamento/NfeCancelamento2.asmx"
                If UF = MyEnum.C_UF.GO Then _WSCancelamento.Url = "https://nfe.sefaz.go.gov.br/nfe/services/v2/NfeCancelamento2?wsdl"
                If UF = MyEnum.C_UF.MG Then _WSCancelamento.Url = "https://nfe.fazenda.mg.gov.br/nfe2/services/NfeCancelamento2"
                If UF = MyEnum.C_UF.MS Then _WSCancelamento.Url = "https://nfe.fazenda.ms.gov.br/producao/services2/NfeCancelamento2"
                If UF = MyEnum.C_UF.MT Then _WSCancelamento.Url = "https://nfe.sefaz.mt.gov.br/nfews/v2/services/NfeCancelamento2"
                If UF = MyEnum.C_UF.PR Then _WSCancelamento.Url = "https://nfe2.fazenda.pr.gov.br/nfe/NFeCancelamento2"
                If UF = MyEnum.C_UF.PB_SVRS Then _WSCancelamento.Url = "https://nfe.sefazvirtual.rs.gov.br/ws/NfeCancelamento/NfeCancelamento2.asmx"
                If UF = MyEnum.C_UF.PE Then _WSCancelamento.Url = "https://nfe.sefaz.pe.gov.br/nfe-service/services/NfeCancelamento2"
                If UF = MyEnum.C_UF.RS Then _WSCancelamento.Url = "https://nfe.sefaz.rs.gov.br/ws/NfeCancelamento/NfeCancelamento2.asmx"
                If UF = MyEnum.C_UF.SC_SVRS Then _WSCancelamento.Url = "https://nfe.sefazvirtual.rs.gov.br/ws/NfeCancelamento/NfeCancelamento2.asmx"
                If UF = MyEnum.C_UF.SE_SVRS Then _WSCancelamento.Url = "https://nfe.sefazvirtual.rs.gov.br/ws/NfeCancelamento/NfeCancelamento2.asmx"
                If UF = MyEnum.C_UF.RJ_SVRS Then _WSCancelamento.Url = "https://nfe.sefazvirtual.rs.gov.br/ws/NfeCancelamento/NfeCancelamento2.asmx"
                If UF = MyEnum.C_UF.RO_SVRS Then _WSCancelamento.Url = "https://nfe.sefazvirtual.rs.gov.br/ws/NfeCancelamento/NfeCancelamento2.asmx"
                If UF = MyEnum.C_UF.TO_SVRS Then _WSCancelamento.Url = "https://nfe.sefazvirtual.rs.gov.br/ws/NfeCancelamento/NfeCancelamento2.asmx"
                If UF = MyEnum.C_UF.SP Then _WSCancelamento.Url = "https://nfe.fazenda.sp.gov.br/nfeweb/services/nfecancelamento2.asmx"
                If UF = MyEnum.C_UF.RN_SVRS Then
                    _WSCancelamento.Url = "https://www.sefazvirtual.fazenda.gov.br/NFeCancelamento2/NFeCancelamento2.asmx"
                End If
                If UF = MyEnum.C_UF.PA Then _WSCancelamento.Url = "https://www.sefazvirtual.fazenda.gov.br/NFeCancelamento2/NFeCancelamento2.asmx"
                If UF = MyEnum.C_UF.MA_SVAN Then _WSCancelamento.Url = "https://www.sefazvirtual.fazenda.gov.br/NFeCancelamento2/NFeCancelamento2.asmx"
            End If

            ' Same mapping for the homologation (test) environment.
            If Ambiente = MyEnum.TP_Ambiente.Homologacao Then
                If UF = MyEnum.C_UF.AC_SVRS Then _WSCancelamento.Url = "https://homologacao.nfe.sefazvirtual.rs.gov.br/ws/NfeCancelamento/NfeCancelamento2.asmx"
                If UF = MyEnum.C_UF.AM Then _WSCancelamento.Url = "https://homnfe.sefaz.am.gov.br/services2/services/NfeCancelamento2"
                If UF = MyEnum.C_UF.BA Then _WSCancelamento.Url = "https://hnfe.sefaz.ba.gov.br/webservices/nfenw/NfeCancelamento2.asmx"
                If UF = MyEnum.C_UF.CE Then _WSCancelamento.Url = "https://nfeh.sefaz.ce.gov.br/nfe2/services/NfeCancelamento2"
                If UF = MyEnum.C_UF.DF_SVRS Then _WSCancelamento.Url = "https://homologacao.nfe.sefazvirtual.rs.gov.br/ws/NfeCancelamento/NfeCancelamento2.asmx"
                If UF = MyEnum.C_UF.ES Then _WSCancelamento.Url = "https://homologacao.nfe.sefazvirtual.rs.gov.br/ws/NfeCancelamento/NfeCancelamento2.asmx"
                If UF = MyEnum.C_UF.GO Then _WSCancelamento.Url = "https://homolog.sefaz.go.gov.br/nfe/services/v2/NfeCancelamento2?wsdl"
                If UF = MyEnum.C_UF.MG Then _WSCancelamento.Url = "https://hnfe.fazenda.mg.gov.br/nfe2/services/NfeCancelamento2"
                If UF = MyEnum.C_UF.MS Then _WSCancelamento.Url = "https://homologacao.nfe.ms.gov.br/homologacao/services2/NfeCancelamento2"
                If UF = MyEnum.C_UF.MT Then _WSCancelamento.Url = "https://homologacao.sefaz.mt.gov.br/nfews/v2/services/NfeCancelamento2?wsdl"
                If UF = MyEnum.C_UF.PR Then _WSCancelamento.Url = "https://homologacao.nfe2.fazenda.pr.gov.br/nfe/NFeCancelamento2?wsdl"
                If UF = MyEnum.C_UF.PB_SVRS Then _WSCancelamento.Url = "https://homologacao.nfe.sefazvirtual.rs.gov.br/ws/NfeCancelamento/NfeCancelamento2.asmx"
                If UF = MyEnum.C_UF.PE Then _WSCancelamento.Url = "https://nfehomolog.sefaz.pe.gov.br/nfe-service/services/NfeCancelamento2"
                If UF = MyEnum.C_UF.RS Then _WSCancelamento.Url = "https://homologacao.nfe.sefaz.rs.gov.br/ws/NfeCancelamento/NfeCancelamento2.asmx"
                If UF = MyEnum.C_UF.SC_SVRS Then _WSCancelamento.Url = "https://homologacao.nfe.sefazvirtual.rs.gov.br/ws/NfeCancelamento/NfeCancelamento2.asmx"
                If UF = MyEnum.C_UF.SE_SVRS Then _WSCancelamento.Url = "https://homologacao.nfe.sefazvirtual.rs.gov.br/ws/NfeCancelamento/NfeCancelamento2.asmx"
                If UF = MyEnum.C_UF.RJ_SVRS Then _WSCancelamento.Url = "https://homologacao.nfe.sefazvirtual.rs.gov.br/ws/NfeCancelamento/NfeCancelamento2.asmx"
                If UF = MyEnum.C_UF.RO_SVRS Then _WSCancelamento.Url = "https://homologacao.nfe.sefazvirtual.rs.gov.br/ws/NfeCancelamento/NfeCancelamento2.asmx"
                If UF = MyEnum.C_UF.TO_SVRS Then _WSCancelamento.Url = "https://homologacao.nfe.sefazvirtual.rs.gov.br/ws/NfeCancelamento/NfeCancelamento2.asmx"
                If UF = MyEnum.C_UF.SP Then _WSCancelamento.Url = "https://homologacao.nfe.fazenda.sp.gov.br/nfeweb/services/NfeCancelamento2.asmx"
                If UF = MyEnum.C_UF.RN_SVRS Then
                    _WSCancelamento.Url = "https://hom.sefazvirtual.fazenda.gov.br/NfeCancelamento2/NfeCancelamento2.asmx"
                End If
                If UF = MyEnum.C_UF.PA Then _WSCancelamento.Url = "https://hom.sefazvirtual.fazenda.gov.br/NfeCancelamento2/NfeCancelamento2.asmx"
                If UF = MyEnum.C_UF.MA_SVAN Then _WSCancelamento.Url = "https://hom.sefazvirtual.fazenda.gov.br/NfeCancelamento2/NfeCancelamento2.asmx"
            End If

            ' Contingency is checked after the state tables, so it overrides the endpoint for
            ' every UF.
            If Ambiente = MyEnum.TP_Ambiente.Homologacao And Contigencia = True Then
                _WSCancelamento.Url = "https://hom.nfe.fazenda.gov.br/SCAN/NfeCancelamento2/NfeCancelamento2.asmx"
            End If

            If Ambiente = MyEnum.TP_Ambiente.Producao And Contigencia = True Then
                _WSCancelamento.Url = "https://www.scan.fazenda.gov.br/NfeCancelamento2/NfeCancelamento2.asmx"
            End If


            ' versaoDados matches the versao attribute of cancNFe, and cUF takes the numeric value
            ' of the UF enum.
            Dim cabecNfe As New NFeCancelamento2.nfeCabecMsg
            cabecNfe.versaoDados = "2.00"
            cabecNfe.cUF = UF
            _WSCancelamento.nfeCabecMsgValue = cabecNfe
            ' Only the local reference is dropped; the proxy keeps the header it was given.
            cabecNfe = Nothing

            ' The certificate is presented during the TLS handshake with the chosen endpoint.
            _WSCancelamento.ClientCertificates.Add(certificado)
            ' InnerXml returns the children of the returned node without the node itself, which is
            ' why the outer element is rebuilt below.
            strMsgRetorno = _WSCancelamento.nfeCancelamentoNF2(docCancel).InnerXml
            ' Each child repeats the portal namespace declaration; removing it and declaring it
            ' once on the new root keeps the elements in that namespace, e.g. "<infCanc
            ' xmlns=...><tpAmb>2</tpAmb>" ends up as "<retCancNFe ...><infCanc><tpAmb>2</tpAmb>".
            strMsgRetorno = strMsgRetorno.Replace(" xmlns=""http://www.portalfiscal.inf.br/nfe""", "")
            strMsgRetorno = "<retCancNFe versao=""2.00"" xmlns=""http://www.portalfiscal.inf.br/nfe"">" & strMsgRetorno
            strMsgRetorno += "</retCancNFe>"
            ' The reply is stored before parsing, so it is still available if reading the fields
            ' below fails.
            MsgRetorno = strMsgRetorno
            Dim docRetorno As New XmlDocument
            Dim objElemento As XmlNodeList
            docRetorno.LoadXml(strMsgRetorno)
            ' GetElementsByTagName matches the qualified name, which works here because the
            ' elements carry no prefix; the first occurrence is used, and a missing element makes
            ' the index return Nothing, which throws and ends in the Catch.
            objElemento = docRetorno.GetElementsByTagName("xMotivo")
            Motivo = objElemento(0).InnerText
            ' The environment is taken from the reply rather than the Ambiente argument.
            objElemento = docRetorno.GetElementsByTagName("tpAmb")
            strAmbiente = objElemento(0).InnerText
            objElemento = docRetorno.GetElementsByTagName("cStat")
            Cstat = objElemento(0).InnerText
            Return True
        Catch objException As Exception
            ' Any exception, whether file access, a wrong certificate password, a network error, a
            ' SOAP fault or a malformed reply, ends here with False and the exception text in
            ' MsgErro.
            Cancelar = False
            MsgErro = objException.Message
        End Try
    End Function
End Class
