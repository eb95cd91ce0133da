' Builds an NF-e cancellation request as XML, writes it to nfeCancel.xml in the given folder, has
' it signed, and sends the signed content to a cancellation web service picked by UF, environment
' and contingency flag. Cancelar drives the whole path: it builds the XML, writes the file, signs
' it, reloads it, picks a certificate, picks the endpoint, makes the SOAP call and parses the
' reply. Results come back only through the properties. MsgErro is set on failure, MsgRetorno
' holds the raw reply, and strAmbiente and Cstat hold values read from it. None of these are
' cleared when a call starts, so values from an earlier call remain until overwritten.
Imports System.Xml

''' <summary>
''' With ClassInterfaceType.None no class interface is generated, so COM clients reach these members
''' only through INfeCancelamento.
''' </summary>
<System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None)> _
Public Class WS_NfeCancelamento
    Implements INfeCancelamento

    ''' <summary>
    ''' Text of the first cStat element in the last reply that was parsed.
    ''' </summary>
    Private mvarCstat As String
    Private mvarMsgRetorno As String
    ''' <summary>
    ''' Holds the tpAmb returned by the server, not the Ambiente argument passed to Cancelar.
    ''' </summary>
    Private mvarAmbiente As String
    ''' <summary>
    ''' Set only on failure paths of Cancelar, either with a fixed message or with the caught
    ''' exception's message.
    ''' </summary>
    Private mvarMsgErro As String


    Public Property MsgErro() As String Implements INfeCancelamento.MsgErro
        Get
            Return mvarMsgErro
        End Get
        Set(ByVal value As String)
            mvarMsgErro = value
        End Set
    End Property

    Public Property strAmbiente() As String Implements INfeCancelamento.strAmbiente
        Get
            Return mvarAmbiente
        End Get
        Set(ByVal value As String)
            mvarAmbiente = value
        End Set
    End Property

    Public Property MsgRetorno() As String Implements INfeCancelamento.MsgRetorno
        Get
            Return mvarMsgRetorno
        End Get
        Set(ByVal value As String)
            mvarMsgRetorno = value
        End Set
    End Property

    Public Property Cstat() As String Implements INfeCancelamento.Cstat
        Get
            Return mvarCstat
        End Get
        Set(ByVal value As String)
            mvarCstat = value
        End Set
    End Property

    ''' <summary>
    ''' Returns True once the service answered and both tpAmb and cStat were read; True does not
    ''' mean the cancellation was accepted, so callers must inspect Cstat. It returns False if
    ''' signing fails, if the A1 file is missing, if no A3 certificate is chosen or found, or on any
    ''' exception.
    ''' </summary>
    Public Function Cancelar(ByVal UF As MyEnum.C_UF, ByVal PastaDestino As String, ByVal Ambiente As MyEnum.TP_Ambiente, ByVal ChaveNFe As String, ByVal NAutorizacao As String, ByVal Justificativa As String, ByVal TpCertificado As TipoCertificado, ByVal ArquivoCertificado_A1 As String, ByVal SenhaCertificado_A1 As String, ByVal NomeCertificado_A3 As String, ByVal Contigencia As Boolean, ByVal IDLiberacao As String) As Boolean Implements INfeCancelamento.Cancelar
        Dim SoapHeader As String = ""
        Dim SoapBody As String = ""
        Dim XMLRetorno As String = ""
        ' Web service proxy; its Url is overwritten further down according to UF, Ambiente and
        ' Contigencia.
        Dim nfeCanc As New NFe_GalbeVan.NFeCancelamento.NfeCancelamento
        Dim XMLConteudo As String = ""
        Try
            'Montando os dados para o Serviço de Cancelamento
            XMLConteudo = "<?xml version=""1.0"" encoding=""UTF-8"" ?>"
            ' The versao value here must match versaoDados in the SOAP header built below;
            ' changing one requires changing the other.
            XMLConteudo = XMLConteudo & "<cancNFe xmlns=""http://www.portalfiscal.inf.br/nfe"" versao=""1.07"">"
            ' The Id attribute is the key prefixed with "ID", so key K gives Id="IDK". Signing is
            ' requested against infCanc.
            XMLConteudo = XMLConteudo & "<infCanc Id=""ID" & ChaveNFe & """>"
            ' CStr on an enum yields its underlying numeric value, so tpAmb receives a number
            ' rather than the member name.
            XMLConteudo = XMLConteudo & "<tpAmb>" & CStr(Ambiente) & "</tpAmb>"
            XMLConteudo = XMLConteudo & "<xServ>CANCELAR</xServ>"
            XMLConteudo = XMLConteudo & "<chNFe>" & ChaveNFe & "</chNFe>"
            XMLConteudo = XMLConteudo & "<nProt>" & NAutorizacao & "</nProt>"
            ' The justification is escaped, so text with <, & or quotes stays well-formed.
            XMLConteudo = XMLConteudo & "<xJust>" & System.Security.SecurityElement.Escape(Justificativa) & "</xJust>"
            XMLConteudo = XMLConteudo & "</infCanc>"
            XMLConteudo = XMLConteudo & "</cancNFe>"
            Dim SW As Object
            ' The file name is fixed, so every call using the same folder overwrites the same
            ' file.
            Dim NomeArqSaida As String = PastaDestino & "\nfeCancel.xml"

            ' Removing any previous request keeps content from an earlier call from being signed
            ' and sent.
            If IO.File.Exists(NomeArqSaida) Then IO.File.Delete(NomeArqSaida)
            SW = New IO.StreamWriter(NomeArqSaida, False)
            SW.WriteLine(XMLConteudo)
            ' The writer must be closed before signing, so the content is flushed and the file is
            ' not held open.
            SW.Close()

            'Assinando o Arquivo XML
            Dim NFe_Eletronica As New NFe_GalbeVan.NF_Eletronica
            ' The code reloads this same path after signing and sends that content, so it relies
            ' on the signed result being written back to this file.
            If NFe_Eletronica.Assinar(NomeArqSaida, NFe_GalbeVan.TipoUri.infCanc, TpCertificado, ArquivoCertificado_A1, SenhaCertificado_A1, NomeCertificado_A3, IDLiberacao) = False Then
                MsgErro = "Falha na Assinatura do Arquivo"
                Return False
            End If
            Dim XMLLinhas As New XmlTextReader(NomeArqSaida)
            Dim XMLConteudoNFe As New XmlDocument
            XMLConteudoNFe.Load(XMLLinhas)
            ' Closing the reader after Load releases the file handle.
            XMLLinhas.Close()
            ' An empty certificate stays attached if TpCertificado is neither A1 nor A3.
            Dim NFECertificado As New System.Security.Cryptography.X509Certificates.X509Certificate2
            Dim oResult As System.Xml.XmlNodeList

            'Criando o Objeto do Certificado
            'Selecione o Certificado
            If TpCertificado = TipoCertificado.A1 Then
                If Not IO.File.Exists(ArquivoCertificado_A1) Then
                    MsgErro = "Arquivo de Certificado não Encontrado (" & ArquivoCertificado_A1 & ")"
                    Return False
                End If
                ' Loads the certificate file with its password; a wrong password or unreadable
                ' file throws and ends in the Catch with MsgErro set.
                NFECertificado = New Security.Cryptography.X509Certificates.X509Certificate2(ArquivoCertificado_A1, SenhaCertificado_A1)
            ElseIf TpCertificado = TipoCertificado.A3 Then
                NFECertificado = New Security.Cryptography.X509Certificates.X509Certificate2
                ' Reads the current user's personal ("MY") store; OpenExistingOnly stops a missing
                ' store from being created.
                Dim oSt As New System.Security.Cryptography.X509Certificates.X509Store("MY", System.Security.Cryptography.X509Certificates.StoreLocation.CurrentUser)
                oSt.Open(Security.Cryptography.X509Certificates.OpenFlags.OpenExistingOnly)
                Dim colCertificados As Security.Cryptography.X509Certificates.X509Certificate2Collection = oSt.Certificates
                ' Keeps only certificates valid at this moment.
                colCertificados = colCertificados.Find(Security.Cryptography.X509Certificates.X509FindType.FindByTimeValid, DateTime.Now, False)

                ' Narrows to certificates whose key usage includes DigitalSignature, so the picker
                ' and the name search see only signing certificates.
                Dim colAssinatura As Security.Cryptography.X509Certificates.X509Certificate2Collection = colCertificados.Find(Security.Cryptography.X509Certificates.X509FindType.FindByKeyUsage, Security.Cryptography.X509Certificates.X509KeyUsageFlags.DigitalSignature, False)
                ' An empty name shows an interactive picker; otherwise the certificate is matched
                ' by subject distinguished name without a dialog.
                If NomeCertificado_A3 = "" Then
                    Dim colEscolhidos As Security.Cryptography.X509Certificates.X509Certificate2Collection = Security.Cryptography.X509Certificates.X509Certificate2UI.SelectFromCollection(colAssinatura, "Certificado(s) Digital(is) disponível(is)", "Selecione o Certificado Digital para uso no Mycommerce" & vbCrLf & _
                                                                    "                                                                                Exemplo Sistemas (11) 5555-0100", Security.Cryptography.X509Certificates.X509SelectionFlag.SingleSelection)
                    ' Cancelling the dialog returns an empty collection, which is reported as no
                    ' certificate chosen.
                    If colEscolhidos.Count = 0 Then
                        NFECertificado.Reset()
                        MsgErro = "Nenhum Certificado foi escolhido"
                        Return False
                    Else
                        ' SingleSelection lets the dialog return at most one certificate, so item
                        ' 0 is the selection.
                        NFECertificado = colEscolhidos.Item(0)
                    End If
                Else
                    ' If several certificates share the distinguished name, the first match is
                    ' used.
                    Dim colEscolhidos As Security.Cryptography.X509Certificates.X509Certificate2Collection = colAssinatura.Find(Security.Cryptography.X509Certificates.X509FindType.FindBySubjectDistinguishedName, NomeCertificado_A3, False)
                    If colEscolhidos.Count = 0 Then
                        MsgErro = "O Certificado informado: " & vbCrLf & "**//" & vbCrLf & NomeCertificado_A3 & vbCrLf & "**//" & vbCrLf & "É Inválido"
                        NFECertificado.Reset()
                        Return False
                    Else
                        NFECertificado = colEscolhidos.Item(0)
                    End If
                    oSt.Close()
                End If
            End If

            'Url do Servidor da SEFAZ
            If UF = NFe_GalbeVan.MyEnum.C_UF.BA Then
                ' The endpoint is chosen first by UF and then by Ambiente; a UF not listed here
                ' leaves the proxy's default Url in place. Some branches share endpoints: ES and
                ' RN_SVRS use the same pair, as do PB_SVRS, RJ_SVRS and SC_SVRS.
                If Ambiente = NFe_GalbeVan.MyEnum.TP_Ambiente.Homologacao Then nfeCanc.Url = "https://hnfe.sefaz.ba.gov.br/webservices/nfe/NfeCancelamento.asmx"
                If Ambiente = NFe_GalbeVan.MyEnum.TP_Ambiente.Producao Then nfeCanc.Url = "https://nfe.sefaz.ba.gov.br/webservices/nfe/NfeCancelamento.asmx"
            ElseIf UF = NFe_GalbeVan.MyEnum.C_UF.ES Then
                If Ambiente = NFe_GalbeVan.MyEnum.TP_Ambiente.Homologacao Then nfeCanc.Url = "https://hom.nfe.fazenda.gov.br/NFeCancelamento/NFeCancelamento.asmx"
                If Ambiente = NFe_GalbeVan.MyEnum.TP_Ambiente.Producao Then nfeCanc.Url = "https://www.sefazvirtual.fazenda.gov.br/NFeCancelamento/NFeCancelamento.asmx"
            ElseIf UF = NFe_GalbeVan.MyEnum.C_UF.MG Then
                If Ambiente = NFe_GalbeVan.MyEnum.TP_Ambiente.Homologacao Then nfeCanc.Url = "https://hnfe.fazenda.mg.gov.br/nfe/services/NfeCancelamento"
                If Ambiente = NFe_GalbeVan.MyEnum.TP_Ambiente.Producao Then nfeCanc.Url = "https://nfe.fazenda.mg.gov.br/nfe/services/NfeCancelamento"
            ElseIf UF = NFe_GalbeVan.MyEnum.C_UF.MS Then
                If Ambiente = NFe_GalbeVan.MyEnum.TP_Ambiente.Homologacao Then nfeCanc.Url = "https://homologacao.nfe.ms.gov.br/homologacao/services/NfeCancelamento"
                If Ambiente = NFe_GalbeVan.MyEnum.TP_Ambiente.Producao Then nfeCanc.Url = "https://producao.nfe.ms.gov.br/producao/services/NfeCancelamento"
            ElseIf UF = NFe_GalbeVan.MyEnum.C_UF.MT Then
                ' ServicePointManager.SecurityProtocol is process-wide, so choosing MT also
                ' changes the allowed TLS versions for later connections made by the same process.
                System.Net.ServicePointManager.SecurityProtocol = Net.SecurityProtocolType.Tls12 Or Net.SecurityProtocolType.Tls11 Or Net.SecurityProtocolType.Tls
                If Ambiente = NFe_GalbeVan.MyEnum.TP_Ambiente.Homologacao Then nfeCanc.Url = "https://homologacao.sefaz.mt.gov.br/nfews/NfeCancelamento"
                If Ambiente = NFe_GalbeVan.MyEnum.TP_Ambiente.Producao Then nfeCanc.Url = "https://nfe.sefaz.mt.gov.br/nfews/NfeCancelamento"
            ElseIf UF = NFe_GalbeVan.MyEnum.C_UF.PR Then
                If Ambiente = NFe_GalbeVan.MyEnum.TP_Ambiente.Homologacao Then nfeCanc.Url = "https://homologacao.nfe.fazenda.pr.gov.br/NFENWebServices/services/nfeCancelamentoNF"
                If Ambiente = NFe_GalbeVan.MyEnum.TP_Ambiente.Producao Then nfeCanc.Url = "https://nfe.fazenda.pr.gov.br/NFENWebServices/services/nfeCancelamentoNF"
            ElseIf UF = NFe_GalbeVan.MyEnum.C_UF.SP Then
                If Ambiente = NFe_GalbeVan.MyEnum.TP_Ambiente.Homologacao Then nfeCanc.Url = "https://homologacao.nfe.fazenda.sp.gov.br/nfeweb/services/nfecancelamento.asmx"
                If Ambiente = NFe_GalbeVan.MyEnum.TP_Ambiente.Producao Then nfeCanc.Url = "https://nfe.fazenda.sp.gov.br/nfeweb/services/nfecancelamento.asmx"
            ElseIf UF = NFe_GalbeVan.MyEnum.C_UF.RS Then
                If Ambiente = NFe_GalbeVan.MyEnum.TP_Ambiente.Homologacao Then nfeCanc.Url = "https://homologacao.nfe.sefaz.rs.gov.br/ws/nfecancelamento/NfeCancelamento.asmx"
                If Ambiente = NFe_GalbeVan.MyEnum.TP_Ambiente.Producao Then nfeCanc.Url = "https://nfe.sefaz.rs.gov.br/ws/nfecancelamento/NfeCancelamento.asmx"
            ElseIf UF = NFe_GalbeVan.MyEnum.C_UF.RN_SVRS Then
                If Ambiente = NFe_GalbeVan.MyEnum.TP_Ambiente.Homologacao Then nfeCanc.Url = "https://hom.nfe.fazenda.gov.br/NFeCancelamento/NFeCancelamento.asmx"
                If Ambiente = NFe_GalbeVan.MyEnum.TP_Ambiente.Producao Then nfeCanc.Url = "https://www.sefazvirtual.fazenda.gov.br/NFeCancelamento/NFeCancelamento.asmx"
            ElseIf UF = NFe_GalbeVan.MyEnum.C_UF.PB_SVRS Then
                If Ambiente = NFe_GalbeVan.MyEnum.TP_Ambiente.Homologacao Then nfeCanc.Url = "https://homologacao.nfe.sefazvirtual.rs.gov.br/ws/nfecancelamento/NfeCancelamento.asmx"
                If Ambiente = NFe_GalbeVan.MyEnum.TP_Ambiente.Producao Then nfeCanc.Url = "https://nfe.sefazvirtual.rs.gov.br/ws/nfecancelamento/NfeCancelamento.asmx"
            ElseIf UF = NFe_GalbeVan.MyEnum.C_UF.RJ_SVRS Then
                If Ambiente = NFe_GalbeVan.MyEnum.TP_Ambiente.Homologacao Then nfeCanc.Url = "https://homologacao.nfe.sefazvirtual.rs.gov.br/ws/nfecancelamento/NfeCancelamento.asmx"
                If Ambiente = NFe_GalbeVan.MyEnum.TP_Ambiente.Producao Then nfeCanc.Url = "https://nfe.sefazvirtual.rs.gov.br/ws/nfecancelamento/NfeCancelamento.asmx"
            ElseIf UF = NFe_GalbeVan.MyEnum.C_UF.SC_SVRS Then
                If Ambiente = NFe_GalbeVan.MyEnum.TP_Ambiente.Homologacao Then nfeCanc.Url = "https://homologacao.nfe.sefazvirtual.rs.gov.br/ws/nfecancelamento/NfeCancelamento.asmx"
                If Ambiente = NFe_GalbeVan.MyEnum.TP_Ambiente.Producao Then nfeCanc.Url = "https://nfe.sefazvirtual.rs.gov.br/ws/nfecancelamento/NfeCancelamento.asmx"
            ElseIf UF = NFe_GalbeVan.MyEnum.C_UF.CE Then
                If Ambiente = NFe_GalbeVan.MyEnum.TP_Ambiente.Homologacao Then nfeCanc.Url = "https://nfeh.sefaz.ce.gov.br/nfe/services/NfeCancelamento"
                If Ambiente = NFe_GalbeVan.MyEnum.TP_Ambiente.Producao Then nfeCanc.Url = "https://nfe.sefaz.ce.gov.br/nfe/services/NfeCancelamento"
            ElseIf UF = NFe_GalbeVan.MyEnum.C_UF.PE Then
                If Ambiente = NFe_GalbeVan.MyEnum.TP_Ambiente.Homologacao Then nfeCanc.Url = "https://nfehomolog.sefaz.pe.gov.br/nfe-service/services/NfeCancelamento"
                If Ambiente = NFe_GalbeVan.MyEnum.TP_Ambiente.Producao Then nfeCanc.Url = "https://nfe.sefaz.pe.gov.br/nfe-service/services/NfeCancelamento"
            End If

            'Sobrescreve caso SCAN
            If Ambiente = NFe_GalbeVan.MyEnum.TP_Ambiente.Homologacao And Contigencia = True Then nfeCanc.Url = "https://hom.nfe.fazenda.gov.br/SCAN/NfeCancelamento/NfeCancelamento.asmx"
            ' These contingency checks run after the UF selection, so when Contigencia is True
            ' they replace the URL chosen above for every UF.
            If Ambiente = NFe_GalbeVan.MyEnum.TP_Ambiente.Producao And Contigencia = True Then nfeCanc.Url = "https://www.scan.fazenda.gov.br/NfeCancelamento/NfeCancelamento.asmx"

            'Cabeçalho Request do Serviço
            SoapHeader = "<?xml version=""1.0"" encoding=""UTF-8"" ?>" & _
                         "<cabecMsg xmlns=""http://www.portalfiscal.inf.br/nfe"" versao=""1.02"">" & _
                         "<versaoDados>1.07</versaoDados>" & _
                         "</cabecMsg>"

            ' The body is the reloaded, signed document rather than the unsigned XMLConteudo
            ' string built earlier.
            SoapBody = XMLConteudoNFe.InnerXml
            ' The certificate is attached for TLS client authentication on the HTTPS call.
            nfeCanc.ClientCertificates.Add(NFECertificado)

            XMLRetorno = nfeCanc.nfeCancelamentoNF(SoapHeader, SoapBody)        'Chamada do Método nfeCancelamentoNF
            ' The raw reply is stored before parsing, so it stays available in MsgRetorno even if
            ' parsing below throws.
            MsgRetorno = XMLRetorno

            Dim DadosRet As New System.Xml.XmlDocument
            ' A reply that is not well-formed XML throws here and ends in the Catch.
            DadosRet.LoadXml(XMLRetorno)

            oResult = DadosRet.GetElementsByTagName("tpAmb")
            ' GetElementsByTagName finds the first tpAmb anywhere in the reply. If none exists,
            ' Item(0) is Nothing and the property access throws, which the Catch turns into False.
            strAmbiente = oResult.Item(0).InnerText
            oResult = DadosRet.GetElementsByTagName("cStat")
            ' The same first-occurrence rule applies to cStat, so a missing cStat also ends in the
            ' Catch.
            Cstat = oResult.Item(0).InnerText
            Return True
        Catch ex As Exception
            ' Assigning to the function name sets the return value, which is returned when
            ' execution reaches End Function.
            Cancelar = False
            MsgErro = ex.Message
        End Try
    End Function

End Class
