' Sends an NFC-e batch file to the authorization web service and spreads the reply over string
' properties. EnviaLote loads the batch, reads indSinc to decide whether the infProt block is
' parsed, and checks IDLiberacao against CodigoLiberacao for the issuer CNPJ found after <emit>.
' Only after that check does it choose the client certificate and call the service. The rewrapped
' reply goes to strXML and MsgRetornoxml. Batch-level cStat, xMotivo, nRec and dhRecbto fill their
' properties, and for a synchronous batch the infProt block fills the NFCe_ properties. Every
' False return sets MsgErro first.
Imports System.Xml
Imports System.Security.Cryptography.X509Certificates
Imports System.Net.Security
Imports System.IO
Imports System.Web.Services
Imports System.Web.Services.Protocols

<System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None)> _
Public Class Ws_NFCeEnvia_Lote4G
    Implements INFCeEnvia4G

    Private mvarNFCe_nProt As String

    Public Property NFCe_nProt As String Implements INFCeEnvia4G.NFCe_nProt
        Get
            Return mvarNFCe_nProt
        End Get
        Set(ByVal value As String)
            mvarNFCe_nProt = value
        End Set
    End Property

    Private mvarxMotivo As String

    Public Property xMotivo() As String Implements INFCeEnvia4G.xMotivo
        Get
            Return mvarxMotivo
        End Get
        Set(ByVal value As String)
            mvarxMotivo = value
        End Set
    End Property

    Private mvarNFCe_xMotivo As String

    Public Property NFCe_xMotivo As String Implements INFCeEnvia4G.NFCe_xMotivo
        Get
            Return mvarNFCe_xMotivo
        End Get
        Set(ByVal value As String)
            mvarNFCe_xMotivo = value
        End Set
    End Property

    Private mvarNFCe_cStat As String

    Public Property NFCe_cStat As String Implements INFCeEnvia4G.NFCe_cStat
        Get
            Return mvarNFCe_cStat
        End Get
        Set(ByVal value As String)
            mvarNFCe_cStat = value
        End Set
    End Property

    Private mvarNFCe_digVal As String

    Public Property NFCe_digVal As String Implements INFCeEnvia4G.NFCe_digVal
        Get
            Return mvarNFCe_digVal
        End Get
        Set(ByVal value As String)
            mvarNFCe_digVal = value
        End Set
    End Property

    Private mvarNFCe_dhRecbto As String

    Public Property NFCe_dhRecbto As String Implements INFCeEnvia4G.NFCe_dhRecbto
        Get
            Return mvarNFCe_dhRecbto
        End Get
        Set(ByVal value As String)
            mvarNFCe_dhRecbto = value
        End Set
    End Property

    Private mvarNFCe_tpAmb As String

    Public Property NFCe_tpAmb As String Implements INFCeEnvia4G.NFCe_tpAmb
        Get
            Return mvarNFCe_tpAmb
        End Get
        Set(ByVal value As String)
            mvarNFCe_tpAmb = value
        End Set
    End Property

    Private mvarNFCe_verAplic As String

    Public Property NFCe_verAplic As String Implements INFCeEnvia4G.NFCe_verAplic
        Get
            Return mvarNFCe_verAplic
        End Get
        Set(ByVal value As String)
            mvarNFCe_verAplic = value
        End Set
    End Property

    Private mvarNFCe_chNFe As String

    Public Property NFCe_chNFe As String Implements INFCeEnvia4G.NFCe_chNFe
        Get
            Return mvarNFCe_chNFe
        End Get
        Set(ByVal value As String)
            mvarNFCe_chNFe = value
        End Set
    End Property

    Private mvarstrXML As String

    Public Property strXML As String Implements INFCeEnvia4G.strXML
        Get
            Return mvarstrXML
        End Get
        Set(ByVal value As String)
            mvarstrXML = value
        End Set
    End Property


    ''' <summary>
    ''' Holds the batch receipt time rewritten as dd/MM/yyyy HH:mm:ss, while NFCe_dhRecbto keeps the
    ''' infProt value as the service sent it.
    ''' </summary>
    Private mvardhRecbto As String

    Public Property dhRecbto As String Implements INFCeEnvia4G.dhRecbto
        Get
            Return mvardhRecbto
        End Get
        Set(ByVal value As String)
            mvardhRecbto = value
        End Set
    End Property

    ''' <summary>
    ''' Left unchanged when the reply has no nRec.
    ''' </summary>
    Private mvarNRecibo As String

    Public Property Nrecibo As String Implements INFCeEnvia4G.Nrecibo
        Get
            Return mvarNRecibo
        End Get
        Set(ByVal value As String)
            mvarNRecibo = value
        End Set
    End Property

    Private mvarAmbiente As String

    Public Property strAmbiente As String Implements INFCeEnvia4G.strAmbiente
        Get
            Return mvarAmbiente
        End Get
        Set(ByVal value As String)
            mvarAmbiente = value
        End Set
    End Property

    ''' <summary>
    ''' Receives the same rewrapped reply as strXML.
    ''' </summary>
    Private mvarMsgRetornoXml As String

    Public Property MsgRetornoxml() As String Implements INFCeEnvia4G.MsgRetornoxml
        Get
            Return mvarMsgRetornoXml
        End Get
        Set(ByVal value As String)
            mvarMsgRetornoXml = value
        End Set
    End Property

    ''' <summary>
    ''' Written only on failure, so a True return leaves any earlier message in place.
    ''' </summary>
    Private mvarMsgErro As String

    Public Property MsgErro() As String Implements INFCeEnvia4G.MsgErro
        Get
            Return mvarMsgErro
        End Get
        Set(ByVal value As String)
            mvarMsgErro = value
        End Set
    End Property

    Private mvarCstat As String

    Public Property Cstat() As String Implements INFCeEnvia4G.Cstat
        Get
            Return mvarCstat
        End Get
        Set(ByVal value As String)
            mvarCstat = value
        End Set
    End Property

    ''' <summary>
    ''' Returns True once the reply is parsed through dhRecbto, whatever cStat says; problems inside
    ''' the infProt block never make it return False.
    ''' </summary>
    Public Function EnviaLote(ByVal UF As MyEnum.C_UF,
                                        ByVal Ambiente As MyEnum.TP_Ambiente,
                                        TpCertificado As TipoCertificado,
                                        ByVal Certificado_A1 As String,
                                        ByVal SenhaCertificado_A1 As String,
                                        ByVal NomeCertificado_A3 As String,
                                        ByVal ArquivoLote As String, Contigencia As Boolean,
                                        ByVal IDLiberacao As String) As Boolean Implements INFCeEnvia4G.EnviaLote
        Dim Retorno As String = ""

        Dim CNPJ_EMIT As String
        Dim POSI As Integer


        ' GetTipoProtocolo and the client construction sit before the Try, so exceptions from them
        ' reach the caller instead of MsgErro.
        GetTipoProtocolo(UF)

        Dim objNFe As New NFeRecepcao4.NFeAutorizacao4
        Try
            ' With XmlResolver set to Nothing, any DTD or external entity referenced by the batch
            ' file is not fetched while loading it.
            Dim xmlReader As New XmlTextReader(ArquivoLote)
            xmlReader.XmlResolver = Nothing
            Dim objDoclote As New XmlDocument()

            objDoclote.Load(xmlReader)
            xmlReader.Close()

            Dim Sincrono As Boolean

            Try
                ' If the batch has no indSinc, indexing gives Nothing, the exception is swallowed
                ' and Sincrono keeps its default False; only the exact text 1 selects synchronous
                ' handling.
                Dim strSinc As String = objDoclote.GetElementsByTagName("indSinc")(0).InnerText
                If strSinc = "1" Then
                    Sincrono = True
                Else
                    Sincrono = False
                End If
            Catch ex As Exception

            End Try

            'Verifica o Cnpj na Pasta
            Dim strXMLEmit As String = Mid(objDoclote.InnerXml, InStr(objDoclote.InnerXml, "<emit>", CompareMethod.Text), 40)
            Dim Posicao As Integer
            ' The CNPJ is found by text search, not by XML. The code takes 40 characters starting
            ' at the first <emit> (case-insensitive), looks for <CNPJ> in them and reads the 14
            ' characters after that 6-character tag.
            Posicao = InStr(strXMLEmit, "<CNPJ>", CompareMethod.Text)

            ' Example: with <CNPJ> right after <emit>, Posicao is 7 and the CNPJ is characters 13
            ' to 26 of the slice. If <CNPJ> is not in the slice, Posicao is 0 and 14 characters
            ' from position 6 are read instead. With no <emit> at all, Mid gets start 0 and throws
            ' into the outer Catch.
            CNPJ_EMIT = Mid(strXMLEmit, Posicao + 6, 14)

            ' The code must equal CodigoLiberacao's result for the extracted CNPJ before any
            ' certificate is loaded or anything is sent.
            If IDLiberacao <> CodigoLiberacao(CNPJ_EMIT) Then
                MsgErro = "Código de Liberação Inválido"
                Return False
            End If

            '**********************************************************
            Dim objCertificado As New X509Certificate2

            ' Certificate choice follows the same rules as Consulta and Inutilizar: A1 from a
            ' password-protected file, A3 from the current user's store. Any other TpCertificado
            ' leaves an empty certificate that is still attached.
            If TpCertificado = TipoCertificado.A1 Then
                If Not File.Exists(Certificado_A1) Then
                    MsgErro = "Arquivo de Certificado não Encontrado (" & Certificado_A1 & ")"
                    Return False
                End If

                objCertificado = New X509Certificate2(Certificado_A1, SenhaCertificado_A1)
            Else
                If TpCertificado = TipoCertificado.A3 Then
                    objCertificado = New X509Certificate2()
                    Dim x509Store As X509Store = New X509Store("MY", StoreLocation.CurrentUser)
                    x509Store.Open(OpenFlags.OpenExistingOnly)

                    ' Opção 1. Carrega certificado válido publicado pelo Windows
                    Dim collection As X509Certificate2Collection = x509Store.Certificates
                    collection = collection.Find(X509FindType.FindByTimeValid, DateTime.Now, False)
                    ' Only certificates valid now and allowing digital signatures are offered or
                    ' matched; validOnly False skips chain checks.
                    Dim CertificadosAssinatura As X509Certificate2Collection = collection.Find(X509FindType.FindByKeyUsage, X509KeyUsageFlags.DigitalSignature, False)

                    If NomeCertificado_A3 = "" Then
                        ' With no name, the user picks in a single-selection dialog; cancelling
                        ' gives zero items.
                        Dim scollection As X509Certificate2Collection = X509Certificate2UI.SelectFromCollection(CertificadosAssinatura,
                                                                                                                "Certificado(s) Digital(is) disponível(is)",
                                                                                                                "Selecione o Certificado Digital para uso no " & "Vallerel" & vbCrLf &
                                                                                                                "                                                                                " & "Exemplo Sistemas (00) 5555-0100", X509SelectionFlag.SingleSelection)
                        If scollection.Count = 0 Then
                            objCertificado.Reset()
                            MsgErro = "Nenhum Certificado foi escolhido"
                            Return False
                        Else
                            objCertificado = scollection.Item(0)
                        End If
                    Else
                        ' A given name must equal the full subject distinguished name; the first
                        ' match is used.
                        Dim scollection As X509Certificate2Collection = CertificadosAssinatura.Find(X509FindType.FindBySubjectDistinguishedName, NomeCertificado_A3, False)
                        If scollection.Count = 0 Then
                            MsgErro = "O Certificado informado: " & vbCrLf & "**//" & vbCrLf & NomeCertificado_A3 & vbCrLf & "**//" & vbCrLf & "" & "É Inválido"
                            objCertificado.Reset()
                            Return False
                        Else
                            objCertificado = scollection.Item(0)
                            x509Store.Close()
                        End If
                    End If
                End If
            End If

            ' The endpoint depends on service, environment, UF and the contingency flag.
            objNFe.Url = EnderecoWSNFCe.GetEnderecoWsNFCe(MyEnum.TpServico.TpNFeAutorizacao, Ambiente, UF, Contigencia)

            Dim xDoc As New XmlDocument

            ' The batch document is sent exactly as it was loaded from ArquivoLote.
            xDoc = objDoclote
            objDoclote = Nothing

            objNFe.ClientCertificates.Add(objCertificado)

            ' Only the inner markup of the reply is kept, with its NF-e default-namespace
            ' declarations removed, and it is wrapped in a retEnviNFe root declaring that
            ' namespace once.
            Retorno = objNFe.nfeAutorizacaoLote(xDoc).InnerXml
            Retorno = Retorno.Replace(" xmlns=" & Chr(34) & "http://www.portalfiscal.inf.br/nfe" & Chr(34), "")
            Retorno = "<retEnviNFe versao=" & Chr(34) & "4.00" & Chr(34) & " xmlns=" & Chr(34) & "http://www.portalfiscal.inf.br/nfe" & Chr(34) & ">" & Retorno

            Retorno = Retorno & "</retEnviNFe>"
            Me.strXML = Retorno
            MsgRetornoxml = Retorno
            xDoc = New XmlDocument
            ' With no resolver, DTDs or external entities in the reply are not fetched.
            xDoc.XmlResolver = Nothing
            xDoc.LoadXml(Retorno)
            '*******************************************************
            'Guarda os Dados do Retorno
            Dim nodelist As XmlNodeList
            ' cStat and xMotivo are required: the first of each in document order is read, and a
            ' missing one throws into the outer Catch.
            nodelist = xDoc.GetElementsByTagName("cStat")
            Cstat = nodelist(0).InnerText

            nodelist = xDoc.GetElementsByTagName("xMotivo")
            xMotivo = nodelist(0).InnerText

            Try
                ' nRec is optional; when it is absent, the exception is swallowed.
                nodelist = xDoc.GetElementsByTagName("nRec")
                Nrecibo = nodelist(0).InnerText
            Catch ex As Exception

            End Try

            ' dhRecbto is required as well; the first one in document order is the one used.
            nodelist = xDoc.GetElementsByTagName("dhRecbto")
            dhRecbto = nodelist(0).InnerText
            ' The T between date and time becomes a space so CType can read the text as a Date
            ' before it is reformatted.
            dhRecbto = dhRecbto.Replace("T", " ")
            ' CType parses with the current culture; text it cannot read throws, and the call then
            ' returns False even though the service answered.
            dhRecbto = Format(CType(dhRecbto, Date), "dd/MM/yyyy HH:mm:ss")

            'traz os dados Daqui Para Baixo Quando Lote For Sincrono ********************************************************
            Try
                If Sincrono Then
                    ' The protocol fields start empty, so none keeps a value from an earlier send.
                    NFCe_tpAmb = "" : NFCe_verAplic = "" : NFCe_chNFe = "" : NFCe_dhRecbto = "" : NFCe_cStat = "" : NFCe_xMotivo = "" : NFCe_digVal = "" : NFCe_nProt = ""

                    Dim Posf As Integer
                    ' Example: with <infProt at 200 and </infProt> at 700, Posf is 710 and Mid
                    ' takes 510 characters, 200 through 709, ending right after the closing tag;
                    ' the +10 is the closing tag's length.
                    POSI = InStr(Retorno, "<infProt", CompareMethod.Text)
                    Posf = InStr(Retorno, "</infProt>", CompareMethod.Text) + 10
                    Retorno = Mid(Retorno, POSI, Posf - POSI)
                    ' The slice is reloaded as its own document, so the searches below see only
                    ' the protocol and not the batch-level cStat, xMotivo, tpAmb or dhRecbto.
                    xDoc.LoadXml(Retorno)

                    nodelist = xDoc.GetElementsByTagName("tpAmb")
                    ' Each read takes the first match and throws if the element is absent. A throw
                    ' after the slice keeps the fields read so far, and because POSI is then
                    ' non-zero the Catch copies nothing.
                    NFCe_tpAmb = nodelist(0).InnerText

                    nodelist = xDoc.GetElementsByTagName("verAplic")
                    NFCe_verAplic = nodelist(0).InnerText

                    nodelist = xDoc.GetElementsByTagName("chNFe")
                    NFCe_chNFe = nodelist(0).InnerText

                    nodelist = xDoc.GetElementsByTagName("dhRecbto")
                    NFCe_dhRecbto = nodelist(0).InnerText

                    nodelist = xDoc.GetElementsByTagName("cStat")
                    NFCe_cStat = nodelist(0).InnerText

                    nodelist = xDoc.GetElementsByTagName("xMotivo")
                    NFCe_xMotivo = nodelist(0).InnerText

                    nodelist = xDoc.GetElementsByTagName("digVal")
                    NFCe_digVal = nodelist(0).InnerText

                    ' nProt is read only for protocol status 100 or 150; any other status gets an
                    ' empty nProt.
                    If NFCe_cStat = "100" Or NFCe_cStat = "150" Then
                        nodelist = xDoc.GetElementsByTagName("nProt")
                        NFCe_nProt = nodelist(0).InnerText
                    Else
                        NFCe_nProt = ""
                    End If
                Else
                    ' For an asynchronous batch only NFCe_xMotivo is set; the other NFCe_
                    ' properties are not touched on this path.
                    NFCe_xMotivo = "Retorno Apenas Quando o Lote for Sícrono"
                End If

            Catch ex As Exception
                ' With no infProt, POSI is 0 and Mid throws. The batch status is then copied into
                ' the NFCe_ fields, which were emptied above.
                If (POSI = 0) And (NFCe_xMotivo = "") Then
                    NFCe_xMotivo = xMotivo
                    NFCe_cStat = Cstat
                End If
            End Try

            xDoc = Nothing
            Return True
        Catch ex As Exception
            ' The current xMotivo is appended. It is this reply's reason only if the failure came
            ' after it was read; otherwise it is whatever the property held before.
            MsgErro = ex.Message & vbCrLf & xMotivo
            Return False
        End Try
    End Function

End Class
