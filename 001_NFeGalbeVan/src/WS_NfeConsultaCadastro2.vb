' Queries a per-state web service for the registration data of one CNPJ, CPF or IE and exposes the
' reply as string properties. ConsultaCadastro works in a fixed order. It picks a signing
' certificate from a file or from the user's certificate store, points a late-bound proxy at the
' state's URL, builds a ConsCad request and sends it. It then stores the raw reply in MsgRetorno,
' the status in CStat and xMotivo and, for one status, the registration and address fields. All
' results live on the instance, so each call overwrites the previous lookup, and one instance
' serves one lookup at a time. Fill, ToXmlString and FromXmlString move the same public properties
' to and from database rows and XML.
Imports System.ComponentModel
Imports System.IO
Imports System.Security.Cryptography.X509Certificates
Imports System.Text
Imports System.Xml
Imports System.Xml.Serialization

''' <summary>
''' ClassInterfaceType.None stops COM from generating a class interface, so COM clients reach this
''' object only through INfeConsultaCadastro2. XmlRoot names the root element that ToXmlString
''' writes and FromXmlString expects.
''' </summary>
<Serializable(), XmlRoot("WS_NfeConsultaCadastro2"), System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None)> _
Public Class WS_NfeConsultaCadastro2
    Implements NFe_GalbeVan.INfeConsultaCadastro2

#Region "ATRIBUTOS DA CLASSE"

    ''' <summary>
    ''' Every backing field starts as an empty string, so a property read before any lookup returns
    ''' "" rather than Nothing, and Fill and the reply parser can overwrite each field
    ''' independently.
    ''' </summary>
    Private m_IE As String = ""
    Private m_CNPJ As String = ""
    Private m_UF As String = ""
    Private m_cSit As String = ""
    Private m_indCredNFe As String = ""
    Private m_indCredCTe As String = ""
    Private m_xNome As String = ""
    Private m_xFant As String = ""
    Private m_xRegApur As String = ""
    Private m_CNAE As String = ""
    Private m_dIniAtiv As String = ""
    Private m_dUltSit As String = ""
    Private m_xLgr As String = ""
    Private m_nro As String = ""
    Private m_xCpl As String = ""
    Private m_xBairro As String = ""
    Private m_cMun As String = ""
    Private m_xMun As String = ""
    Private m_CEP As String = ""
    ''' <summary>
    ''' Written only on the failure paths of ConsultaCadastro and never cleared on success, so
    ''' MsgErro is meaningful only right after a call that returned False.
    ''' </summary>
    Private m_MsgErro As String = ""
    ''' <summary>
    ''' Holds the rebuilt reply document with an XML declaration in front. A call that fails before
    ''' the reply arrives leaves the previous value here.
    ''' </summary>
    Private m_MsgRetorno As String = ""
    Private m_Cstat As String = ""
    Private m_xMotivo As String = ""
    Private m_Log As String = False
#End Region

#Region "PROPRIEDADES DA INTERFACE"

    'PROPRIEDADE PARA HABILITAR LOG
    Private Property Log() As Boolean Implements INfeConsultaCadastro2.Log
        Get
            ' Log, CStat and xMotivo are Private but still implement interface members, so callers
            ' reach them only through INfeConsultaCadastro2. TypeDescriptor in Fill and
            ' XmlSerializer both see public members only, so these three are never filled from
            ' rows nor written to XML.
            Log = m_Log
        End Get
        Set(ByVal value As Boolean)
            m_Log = value
        End Set
    End Property

    ''' <summary>
    ''' Holds the text of the first cStat element of the last reply. ConsultaCadastro compares it
    ''' with the numbers 111 and 113, and the string is converted to a number for each comparison.
    ''' </summary>
    Private Property CStat() As String Implements INfeConsultaCadastro2.Cstat
        Get
            CStat = m_Cstat
        End Get
        Set(ByVal Value As String)
            m_Cstat = Value
        End Set
    End Property

    Private Property xMotivo() As String Implements INfeConsultaCadastro2.xMotivo
        Get
            xMotivo = m_xMotivo
        End Get
        Set(ByVal Value As String)
            m_xMotivo = Value
        End Set
    End Property

    Public Property MsgErro() As String Implements INfeConsultaCadastro2.MsgErro
        Get
            MsgErro = m_MsgErro
        End Get
        Set(ByVal Value As String)
            m_MsgErro = Value
        End Set
    End Property

    Public Property MsgRetorno() As String Implements INfeConsultaCadastro2.MsgRetorno
        Get
            MsgRetorno = m_MsgRetorno
        End Get
        Set(ByVal Value As String)
            m_MsgRetorno = Value
        End Set
    End Property

#End Region

#Region "PROPRIEDADES DA CLASSE"

    ''' <summary>
    ''' The registration properties from here on are reset to "" once a reply's status has been
    ''' read, and they are filled only for status 111. Their names match the reply's XML element
    ''' names and the column names Fill looks for.
    ''' </summary>
    Public Property IE() As String Implements INfeConsultaCadastro2.IE
        Get
            Return m_IE
        End Get
        Set(ByVal Value As String)
            m_IE = Value
        End Set
    End Property

    Public Property CNPJ() As String Implements INfeConsultaCadastro2.CNPJ
        Get
            Return m_CNPJ
        End Get
        Set(ByVal Value As String)
            m_CNPJ = Value
        End Set
    End Property

    Public Property UF() As String Implements INfeConsultaCadastro2.UF
        Get
            Return m_UF
        End Get
        Set(ByVal Value As String)
            m_UF = Value
        End Set
    End Property

    Public Property cSit() As String Implements INfeConsultaCadastro2.cSit
        Get
            Return m_cSit
        End Get
        Set(ByVal Value As String)
            m_cSit = Value
        End Set
    End Property

    Public Property indCredNFe() As String Implements INfeConsultaCadastro2.indCredNFe
        Get
            Return m_indCredNFe
        End Get
        Set(ByVal Value As String)
            m_indCredNFe = Value
        End Set
    End Property

    Public Property indCredCTe() As String Implements INfeConsultaCadastro2.indCredCTe
        Get
            Return m_indCredCTe
        End Get
        Set(ByVal Value As String)
            m_indCredCTe = Value
        End Set
    End Property

    Public Property xNome() As String Implements INfeConsultaCadastro2.xNome
        Get
            Return m_xNome
        End Get
        Set(ByVal Value As String)
            m_xNome = Value
        End Set
    End Property

    Public Property xFant() As String Implements INfeConsultaCadastro2.xFant
        Get
            Return m_xFant
        End Get
        Set(ByVal Value As String)
            m_xFant = Value
        End Set
    End Property

    Public Property xRegApur() As String Implements INfeConsultaCadastro2.xRegApur
        Get
            Return m_xRegApur
        End Get
        Set(ByVal Value As String)
            m_xRegApur = Value
        End Set
    End Property

    Public Property CNAE() As String Implements INfeConsultaCadastro2.CNAE
        Get
            Return m_CNAE
        End Get
        Set(ByVal Value As String)
            m_CNAE = Value
        End Set
    End Property

    Public Property dIniAtiv() As String Implements INfeConsultaCadastro2.dIniAtiv
        Get
            Return m_dIniAtiv
        End Get
        Set(ByVal Value As String)
            m_dIniAtiv = Value
        End Set
    End Property

    Public Property dUltSit() As String Implements INfeConsultaCadastro2.dUltSit
        Get
            Return m_dUltSit
        End Get
        Set(ByVal Value As String)
            m_dUltSit = Value
        End Set
    End Property

    Public Property xLgr() As String Implements INfeConsultaCadastro2.xLgr
        Get
            Return m_xLgr
        End Get
        Set(ByVal Value As String)
            m_xLgr = Value
        End Set
    End Property

    Public Property nro() As String Implements INfeConsultaCadastro2.nro
        Get
            Return m_nro
        End Get
        Set(ByVal Value As String)
            m_nro = Value
        End Set
    End Property

    Public Property xCpl() As String Implements INfeConsultaCadastro2.xCpl
        Get
            Return m_xCpl
        End Get
        Set(ByVal Value As String)
            m_xCpl = Value
        End Set
    End Property

    Public Property xBairro() As String Implements INfeConsultaCadastro2.xBairro
        Get
            Return m_xBairro
        End Get
        Set(ByVal Value As String)
            m_xBairro = Value
        End Set
    End Property

    Public Property cMun() As String Implements INfeConsultaCadastro2.cMun
        Get
            Return m_cMun
        End Get
        Set(ByVal Value As String)
            m_cMun = Value
        End Set
    End Property

    Public Property xMun() As String Implements INfeConsultaCadastro2.xMun
        Get
            Return m_xMun
        End Get
        Set(ByVal Value As String)
            m_xMun = Value
        End Set
    End Property

    Public Property CEP() As String Implements INfeConsultaCadastro2.CEP
        Get
            Return m_CEP
        End Get
        Set(ByVal Value As String)
            m_CEP = Value
        End Set
    End Property

#End Region

#Region "METODOS DA INTERFACE E DA CLASSE"

    ''' <summary>
    ''' Copies the reader's current record into every writable public property whose name matches a
    ''' column, so the reader must already be positioned on a row. A DBNull cell leaves the property
    ''' unchanged. For example, a reader with only an xNome column sets xNome and leaves every other
    ''' property as it was.
    ''' </summary>
    Private Sub Fill(ByVal dr As SqlClient.SqlDataReader)
        Dim properties As PropertyDescriptorCollection = TypeDescriptor.GetProperties(Me)

        ' GetProperties(Me) lists the public properties of this instance, MsgErro and MsgRetorno
        ' included, so columns with either name are copied too.
        For i As Integer = 0 To properties.Count - 1
            Dim [property] As PropertyDescriptor = properties(i)
            If Not [property].IsReadOnly Then
                Try
                    ' Looking up a column the record lacks throws inside the Try, and the empty
                    ' Catch skips only that property; this is how unmatched properties are passed
                    ' over.
                    If Not dr.Item([property].Name).Equals(DBNull.Value) Then
                        ' Every public property here is String, so only a string cell takes the
                        ' direct branch. Any other cell type goes through the property's
                        ' TypeConverter, and if that throws, the property keeps its value.
                        If Not [property].PropertyType.Equals(dr.Item([property].Name).GetType) Then
                            [property].SetValue(Me, [property].Converter.ConvertFrom(dr.Item([property].Name)))
                        Else
                            [property].SetValue(Me, dr.Item([property].Name))
                        End If
                    End If
                Catch ex As Exception
                End Try
            End If
        Next

    End Sub

    ''' <summary>
    ''' Same name-based mapping as the reader overload, applied to a DataRow. DataRow.Item throws
    ''' for an unknown column name, which again only skips that property.
    ''' </summary>
    Private Sub Fill(ByVal dr As DataRow)
        Dim properties As PropertyDescriptorCollection = TypeDescriptor.GetProperties(Me)

        For i As Integer = 0 To properties.Count - 1
            Dim [property] As PropertyDescriptor = properties(i)
            If Not [property].IsReadOnly Then
                Try
                    If Not dr.Item([property].Name).Equals(DBNull.Value) Then
                        If Not [property].PropertyType.Equals(dr.Item([property].Name).GetType) Then
                            [property].SetValue(Me, [property].Converter.ConvertFrom(dr.Item([property].Name)))
                        Else
                            [property].SetValue(Me, dr.Item([property].Name))
                        End If
                    End If
                Catch ex As Exception
                End Try
            End If
        Next

    End Sub

    ''' <summary>
    ''' Serializes the public read/write properties with XmlSerializer into an in-memory stream and
    ''' decodes the bytes as ASCII.
    ''' </summary>
    Private Function ToXmlString() As String
        Dim serializer As XmlSerializer = New XmlSerializer(Me.GetType())
        Dim writer As MemoryStream = New MemoryStream()
        serializer.Serialize(writer, Me)
        ' ToArray returns only the bytes written, not the stream's whole buffer, so no trailing
        ' zero bytes reach the string.
        Return Encoding.ASCII.GetString(writer.ToArray())
    End Function

    ''' <summary>
    ''' Builds a new instance from XML shaped like the ToXmlString output. It returns that new
    ''' object and leaves the fields of the current instance untouched.
    ''' </summary>
    Private Function FromXmlString(ByVal xml As String) As WS_NfeConsultaCadastro2 Implements INfeConsultaCadastro2.FromXmlString
        Dim serializer As XmlSerializer = New XmlSerializer(Me.GetType())
        Dim reader As XmlTextReader = New XmlTextReader(New StringReader(xml))
        ' Clearing the resolver keeps the reader from fetching external DTDs or entities named in
        ' the input.
        reader.XmlResolver = Nothing
        Return serializer.Deserialize(reader)
    End Function

    ''' <summary>
    ''' Returns False with MsgErro set when no certificate is obtained or any step throws. Returns
    ''' True whenever the reply was parsed far enough to read cStat and xMotivo, whatever that
    ''' status is. Each parsing stage reads the response text left by the stage before it, so the
    ''' order of the blocks below matters.
    ''' </summary>
    Public Function ConsultaCadastro(ByVal cUF As MyEnum.C_UF, ByVal TipoDoc As T_DOC, ByVal NumeroDoc As String, ByVal TpCertificado As TipoCertificado, ByVal ArquivoCertificado_A1 As String, ByVal SenhaCertificado_A1 As String, ByVal NomeCertificado_A3 As String) As Boolean Implements INfeConsultaCadastro2.ConsultaCadastro

        Dim doc As New XmlDocument
        Dim tipoconsulta As String = ""
        Dim SiglaUF As String = ""
        Dim response As String = ""
        ' One version value goes into the header's versaoDados, the request's versao attribute and
        ' the rebuilt reply root, which keeps the three consistent.
        Dim _Versao As String = "2.00"

        ' Desse jeito devemos atualizar a versão para cada UF conforme a atualização da versão do manual
        If cUF = MyEnum.C_UF.MS Then _Versao = "3.10"

        ' The proxy is used late-bound through Object, so Url, ClientCertificates,
        ' nfeCabecMsgValue and consultaCadastro2 must exist with these names on it. CE goes through
        ' the same CadConsultaCadastro2 service as the other states.
        Dim ws As Object
        If cUF = MyEnum.C_UF.CE Then
            ws = New NFeConsultaCadastro.CadConsultaCadastro2
        Else
            ws = New NFeConsultaCadastro.CadConsultaCadastro2
        End If

        'LIMPA MASCARA DE CPF, CNPJ OU INSCRICAO ESTADUAL
        '------------------------------------------------------------------------
        NumeroDoc = RemoveNaoNumericos(NumeroDoc)
        '------------------------------------------------------------------------

        Try

            '_____________________________________________________________________________________

            'ADICIONA CERTIFICADO DIGITAL NO WEBSERVICE
            '------------------------------------------------------------------------
            Dim Certificado As New X509Certificate2
            ' With A1 the certificate is loaded from a file plus a password, and with A3 it is
            ' picked from the current user's personal store. Any other TipoCertificado value
            ' leaves Certificado as the empty instance created above, and that instance is still
            ' added to the proxy.
            If TpCertificado = TipoCertificado.A1 Then

                'VERIFICA SE EXISTE O ARQUIVO DO CERTIFICADO DIGITAL
                '----------------------------------------------------------------
                If Not File.Exists(ArquivoCertificado_A1) Then
                    ' The missing-file case returns before any network work, and the path is
                    ' echoed in the message.
                    MsgErro = "Arquivo de Certificado não Encontrado (" & ArquivoCertificado_A1 & ")"
                    Return False
                End If
                '----------------------------------------------------------------

                Certificado = New X509Certificate2(ArquivoCertificado_A1, SenhaCertificado_A1)

            ElseIf TpCertificado = TipoCertificado.A3 Then

                Certificado = New X509Certificate2

                ' MY is the current user's personal store. OpenExistingOnly makes Open throw
                ' rather than create the store when it does not exist.
                Dim store As X509Store = New X509Store("MY", StoreLocation.CurrentUser)
                store.Open(OpenFlags.OpenExistingOnly)

                Dim collection As X509Certificate2Collection = store.Certificates
                ' Narrows the store in two passes: certificates valid at this moment, then those
                ' whose key usage includes digital signature. The False argument means
                ' certificates are not dropped for failing chain validation.
                Dim certsValidos As X509Certificate2Collection = collection.Find(X509FindType.FindByTimeValid, DateTime.Now, False)
                Dim certsAssinatura As X509Certificate2Collection = certsValidos.Find(X509FindType.FindByKeyUsage, X509KeyUsageFlags.DigitalSignature, False)

                ' An empty name shows the platform's certificate selection dialog over the
                ' filtered list with single selection, which needs an interactive desktop session.
                If NomeCertificado_A3 = "" Then
                    Dim certsEscolhidos As X509Certificate2Collection = X509Certificate2UI.SelectFromCollection(certsAssinatura, "Certificado(s) Digital(is) disponível(is)", "Selecione o Certificado Digital para uso no Vallerel" & vbCrLf & _
                                                                                                            "                                                                                Fornecedor Exemplo (00) 0000-0000", X509SelectionFlag.SingleSelection)

                    ' Cancelling the dialog gives an empty collection, which is treated as no
                    ' certificate chosen.
                    If certsEscolhidos.Count = 0 Then
                        Certificado.Reset()

                        MsgErro = "Nenhum Certificado foi escolhido"
                        Return False
                    End If

                    Certificado = certsEscolhidos.Item(0)
                Else
                    ' The given name must match the certificate's full subject distinguished name.
                    ' When several filtered certificates share that subject, the first one is
                    ' used.
                    Dim certsEscolhidos As X509Certificate2Collection = certsAssinatura.Find(X509FindType.FindBySubjectDistinguishedName, NomeCertificado_A3, False)

                    If certsEscolhidos.Count = 0 Then
                        MsgErro = "O Certificado informado: " & vbCrLf & "**//" & vbCrLf & NomeCertificado_A3 & vbCrLf & "**//" & vbCrLf & "É Inválido"
                        Certificado.Reset()

                        Return False
                    End If

                    Certificado = certsEscolhidos.Item(0)
                    store.Close()
                End If

            End If

            '_____________________________________________________________________________________
            If cUF = MyEnum.C_UF.AM Then ws.Url = "https://nfe.sefaz.am.gov.br/services2/services/CadConsultaCadastro2?WSDL"
            ' Each state code selects one endpoint, and several codes below share the same
            ' virtual-service endpoint. A code with no line here leaves the proxy's Url as it was
            ' constructed.
            If cUF = MyEnum.C_UF.BA Then ws.Url = "https://nfe.sefaz.ba.gov.br/webservices/nfenw/CadConsultaCadastro2.asmx"
            If cUF = MyEnum.C_UF.CE Then ws.Url = "https://nfe.sefaz.ce.gov.br/nfe2/services/CadConsultaCadastro2"
            If cUF = MyEnum.C_UF.GO Then ws.Url = "https://nfe.sefaz.go.gov.br/nfe/services/v2/CadConsultaCadastro2?wsdl"
            If cUF = MyEnum.C_UF.MG Then ws.Url = "https://nfe.fazenda.mg.gov.br/nfe2/services/cadconsultacadastro2"
            If cUF = MyEnum.C_UF.MS Then ws.Url = "https://nfe.fazenda.ms.gov.br/producao/services2/CadConsultaCadastro2"
            If cUF = MyEnum.C_UF.MT Then ws.Url = "https://nfe.sefaz.mt.gov.br/nfews/v2/services/CadConsultaCadastro2?wsdl"
            If cUF = MyEnum.C_UF.PR Then ws.Url = "https://nfe.fazenda.pr.gov.br/nfe/CadConsultaCadastro2?wsdl"
            If cUF = MyEnum.C_UF.PE Then ws.Url = "https://nfe.sefaz.pe.gov.br/nfe-service/services/CadConsultaCadastro2"
            If cUF = MyEnum.C_UF.RS Then ws.Url = "https://cad.sefazrs.rs.gov.br/ws/cadconsultacadastro/cadconsultacadastro2.asmx"
            If cUF = MyEnum.C_UF.SP Then ws.Url = "https://nfe.fazenda.sp.gov.br/ws/cadconsultacadastro2.asmx"
            ' -------------- Meu Obs: SVRS ----------
            If cUF = MyEnum.C_UF.AP_SVRS Then ws.Url = ""
            If cUF = MyEnum.C_UF.ES Then ws.Url = ""
            If cUF = MyEnum.C_UF.PA Then ws.Url = ""
            If cUF = MyEnum.C_UF.MA_SVAN Then ws.Url = "https://sistemas.sefaz.ma.gov.br/wscadastro/CadConsultaCadastro2?wsdl"
            If cUF = MyEnum.C_UF.AL_SVRS Then ws.Url = ""
            If cUF = MyEnum.C_UF.AC_SVRS Then ws.Url = "https://svp-ws.sefazvirtual.rs.gov.br/ws/CadConsultaCadastro/CadConsultaCadastro2.asmx"
            ' ES is also assigned earlier in this list, and because this line runs later, its
            ' value is the one that stays.
            If cUF = MyEnum.C_UF.ES Then ws.Url = "https://app.sefaz.es.gov.br/ConsultaCadastroService/CadConsultaCadastro2.asmx"
            If cUF = MyEnum.C_UF.DF_SVRS Then ws.Url = "https://svp-ws.sefazvirtual.rs.gov.br/ws/CadConsultaCadastro/CadConsultaCadastro2.asmx"
            If cUF = MyEnum.C_UF.PB_SVRS Then ws.Url = "https://svp-ws.sefazvirtual.rs.gov.br/ws/CadConsultaCadastro/CadConsultaCadastro2.asmx"
            If cUF = MyEnum.C_UF.SC_SVRS Then ws.Url = "https://svp-ws.sefazvirtual.rs.gov.br/ws/CadConsultaCadastro/CadConsultaCadastro2.asmx"
            If cUF = MyEnum.C_UF.SE_SVRS Then ws.Url = "https://svp-ws.sefazvirtual.rs.gov.br/ws/CadConsultaCadastro/CadConsultaCadastro2.asmx"
            If cUF = MyEnum.C_UF.RJ_SVRS Then ws.Url = ""
            If cUF = MyEnum.C_UF.RN_SVRS Then ws.Url = "https://svp-ws.sefazvirtual.rs.gov.br/ws/CadConsultaCadastro/CadConsultaCadastro2.asmx"
            If cUF = MyEnum.C_UF.RO_SVRS Then ws.Url = ""
            If cUF = MyEnum.C_UF.TO_SVRS Then ws.Url = ""
            '-----------------------------------------------------------------------------------------------

            SiglaUF = PegaNomeUF(cUF)

            '-----------------------------------
            Dim CabecMsg As Object
            If cUF = MyEnum.C_UF.CE Then
                CabecMsg = New NFeConsultaCadastro.nfeCabecMsg
            Else
                CabecMsg = New NFeConsultaCadastro.nfeCabecMsg
            End If

            ' The header carries the version and the state's numeric code, and it is attached to
            ' the proxy before the call is made.
            CabecMsg.versaoDados = _Versao
            CabecMsg.cUF = cUF
            ws.nfeCabecMsgValue = CabecMsg
            CabecMsg = Nothing

            'NomeDoElemento
            If TipoDoc = T_DOC.CNPJ Then tipoconsulta = "CNPJ"
            ' Any TipoDoc other than these three leaves tipoconsulta empty. The request text then
            ' contains an empty tag name, LoadXml throws, and the Catch returns False.
            If TipoDoc = T_DOC.CPF Then tipoconsulta = "CPF"
            ' For example, with a state code of 35, TipoDoc CNPJ and version 2.00, the request is
            ' a ConsCad with versao 2.00 whose infCons holds xServ CONS-CAD, UF SP and a CNPJ
            ' element carrying NumeroDoc.
            If TipoDoc = T_DOC.IE Then tipoconsulta = "IE"

            '----------------------------------------

            doc.LoadXml("<?xml version=""1.0"" encoding=""UTF-8""?><ConsCad xmlns=""http://www.portalfiscal.inf.br/nfe"" versao=""" & _Versao & """><infCons><xServ>CONS-CAD</xServ><UF>" & SiglaUF & "</UF><" & tipoconsulta & ">" & NumeroDoc & "</" & tipoconsulta & "></infCons></ConsCad>")

            ' The chosen certificate is attached as a client certificate for the HTTPS connection
            ' to the endpoint.
            ws.ClientCertificates.Add(Certificado)
            If Log = True Then
                ' When Log is on, the same request text is appended, not overwritten, to a fixed
                ' file on drive C, so successive lookups pile up in one file with no separator. A
                ' write failure there also ends in the Catch with False.
                IO.File.AppendAllText("C:\Ped_ConsultaCadastro.xml", "<?xml version=""1.0"" encoding=""UTF-8""?><ConsCad xmlns=""http://www.portalfiscal.inf.br/nfe"" versao=""" & _Versao & """><infCons><xServ>CONS-CAD</xServ><UF>" & SiglaUF & "</UF><" & tipoconsulta & ">" & NumeroDoc & "</" & tipoconsulta & "></infCons></ConsCad>")
            End If

            ' The proxy returns an XmlNode, and only its InnerXml is kept: the children without
            ' the outer element. That is why a root element is rebuilt below.
            response = ws.consultaCadastro2(doc).InnerXml

            ' Strips the repeated namespace declaration from the children and declares it once on
            ' the rebuilt retConsCad root, giving one document with a single root element even
            ' when the reply has several top-level children.
            response = response.Replace(" xmlns=""http://www.portalfiscal.inf.br/nfe""", "")
            response = "<retConsCad versao=""" & _Versao & """ xmlns=""http://www.portalfiscal.inf.br/nfe"">" & response
            response = response & "</retConsCad>"

            ' MsgRetorno gets the text with an ISO-8859-1 declaration, while retDoc below parses
            ' the same text without one.
            MsgRetorno = "<?xml version=""1.0"" encoding=""ISO-8859-1"" ?>" & response

            Dim retDoc As New XmlDocument
            Dim nodelist As XmlNodeList

            retDoc.XmlResolver = Nothing
            ' MsgRetorno is set before this parse, so a reply that fails to parse still leaves its
            ' text there while the call returns False.
            retDoc.LoadXml(response)

            ' Only the first cStat and the first xMotivo are read. If either is absent,
            ' nodelist(0) is Nothing, InnerText throws, and the call returns False.
            nodelist = retDoc.GetElementsByTagName("cStat")
            CStat = nodelist(0).InnerText

            nodelist = retDoc.GetElementsByTagName("xMotivo")
            xMotivo = nodelist(0).InnerText

            ' Only status 111 fills the registration fields. Any other status, 113 included, still
            ' returns True with only CStat and xMotivo updated and the fields empty, so callers must
            ' check CStat. The fields start empty, so none keeps an earlier lookup's taxpayer.
            IE = "" : CNPJ = "" : UF = "" : cSit = "" : indCredNFe = "" : indCredCTe = "" : xNome = "" : xFant = "" : xRegApur = "" : CNAE = ""
            dIniAtiv = "" : dUltSit = "" : xLgr = "" : nro = "" : xCpl = "" : xBairro = "" : cMun = "" : xMun = "" : CEP = ""
            ' A status that cannot be converted to a number throws at this comparison and ends in
            ' the Catch with False, after CStat and xMotivo are already set.
            If CStat = 111 Then
                ' InStr is 1-based, and CompareMethod.Text makes the tag search case-insensitive.
                ' Only the first opening tag and the first closing tag are used, even when the
                ' reply lists several records.
                Dim posInfCad As Long = InStr(response, "<infCad>", CompareMethod.Text)
                Dim posInfCadF As Long = InStr(response, "</infCad>", CompareMethod.Text)

                If posInfCad > 0 Then

                    ' Mid keeps the text from the opening tag up to just before the closing tag,
                    ' and the closing tag is then added back. Example: with <infCad> at 40 and
                    ' </infCad> at 300, Mid takes 260 characters (positions 40 to 299). A missing
                    ' closing tag gives a negative length, so Mid throws and the call returns
                    ' False.
                    response = Mid(response, posInfCad, posInfCadF - posInfCad) & "</infCad>"

                    ' From here on, response holds only this fragment, so the later ender search
                    ' looks inside the first infCad. When no infCad is found, response is still
                    ' the whole rebuilt reply.
                    retDoc.LoadXml(response)

                    'IE
                    Try
                        ' For AC the code reads IEUnica and for PE it reads IEAtual instead of IE.
                        ' The choice follows the abbreviation from PegaNomeUF, not anything in the
                        ' reply.
                        If SiglaUF = "AC" Then
                            nodelist = retDoc.GetElementsByTagName("IEUnica")
                        ElseIf SiglaUF = "PE" Then
                            nodelist = retDoc.GetElementsByTagName("IEAtual")
                        Else
                            nodelist = retDoc.GetElementsByTagName("IE")
                        End If

                        ' GetElementsByTagName does not return Nothing. When a tag is absent,
                        ' nodelist(0) is Nothing and InnerText throws, so the empty Catch leaves
                        ' the property empty.
                        If Not nodelist Is Nothing Then
                            IE = nodelist(0).InnerText
                        End If
                    Catch ex As Exception
                    End Try

                    'CNPJ
                    Try
                        ' Each field is read in its own Try, so an absent element leaves only that
                        ' property empty and the remaining fields are still read.
                        nodelist = retDoc.GetElementsByTagName("CNPJ")
                        If Not nodelist Is Nothing Then
                            CNPJ = nodelist(0).InnerText
                        End If
                    Catch ex As Exception
                    End Try

                    'UF
                    Try
                        nodelist = retDoc.GetElementsByTagName("UF")
                        If Not nodelist Is Nothing Then
                            ' UF is searched inside the infCad fragment, so it comes from the
                            ' registration record rather than from elsewhere in the reply.
                            UF = nodelist(0).InnerText
                        End If
                    Catch ex As Exception
                    End Try

                    'cSit
                    Try
                        nodelist = retDoc.GetElementsByTagName("cSit")
                        If Not nodelist Is Nothing Then
                            cSit = nodelist(0).InnerText
                        End If
                    Catch ex As Exception
                    End Try

                    'indCredNFe
                    Try
                        nodelist = retDoc.GetElementsByTagName("indCredNFe")
                        If Not nodelist Is Nothing Then
                            indCredNFe = nodelist(0).InnerText
                        End If
                    Catch ex As Exception
                    End Try

                    'indCredCTe
                    Try
                        nodelist = retDoc.GetElementsByTagName("indCredCTe")
                        If Not nodelist Is Nothing Then
                            indCredCTe = nodelist(0).InnerText
                        End If
                    Catch ex As Exception
                    End Try

                    'xNome
                    Try
                        nodelist = retDoc.GetElementsByTagName("xNome")
                        If Not nodelist Is Nothing Then
                            xNome = nodelist(0).InnerText
                        End If
                    Catch ex As Exception
                    End Try

                    'xFant
                    Try
                        nodelist = retDoc.GetElementsByTagName("xFant")
                        If Not nodelist Is Nothing Then
                            xFant = nodelist(0).InnerText
                        End If
                    Catch ex As Exception
                    End Try

                    'xRegApur
                    Try
                        nodelist = retDoc.GetElementsByTagName("xRegApur")
                        If Not nodelist Is Nothing Then
                            xRegApur = nodelist(0).InnerText
                        End If
                    Catch ex As Exception
                    End Try

                    'CNAE
                    Try
                        nodelist = retDoc.GetElementsByTagName("CNAE")
                        If Not nodelist Is Nothing Then
                            CNAE = nodelist(0).InnerText
                        End If
                    Catch ex As Exception
                    End Try

                    'dIniAtiv
                    Try
                        nodelist = retDoc.GetElementsByTagName("dIniAtiv")
                        If Not nodelist Is Nothing Then
                            dIniAtiv = nodelist(0).InnerText
                        End If
                    Catch ex As Exception
                    End Try

                    'dUltSit
                    Try
                        nodelist = retDoc.GetElementsByTagName("dUltSit")
                        If Not nodelist Is Nothing Then
                            dUltSit = nodelist(0).InnerText
                        End If
                    Catch ex As Exception
                    End Try

                End If

                ' The address search runs on the current response text: the infCad fragment when
                ' one was found, otherwise the whole rebuilt reply.
                posInfCad = InStr(response, "<ender>", CompareMethod.Text)
                posInfCadF = InStr(response, "</ender>", CompareMethod.Text)


                If posInfCad > 0 Then

                    ' Same slice-and-close step as for infCad, giving a document whose root is
                    ' ender, so the tag searches below match only address elements.
                    response = Mid(response, posInfCad, posInfCadF - posInfCad) & "</ender>"

                    retDoc.LoadXml(response)

                    'xLgr
                    Try
                        nodelist = retDoc.GetElementsByTagName("xLgr")
                        If Not nodelist Is Nothing Then
                            xLgr = nodelist(0).InnerText
                        End If
                    Catch ex As Exception
                    End Try

                    'nro
                    Try
                        nodelist = retDoc.GetElementsByTagName("nro")
                        If Not nodelist Is Nothing Then
                            nro = nodelist(0).InnerText
                        End If
                    Catch ex As Exception
                    End Try

                    'xCpl
                    Try
                        nodelist = retDoc.GetElementsByTagName("xCpl")
                        If Not nodelist Is Nothing Then
                            xCpl = nodelist(0).InnerText
                        End If
                    Catch ex As Exception
                    End Try

                    'xBairro
                    Try
                        nodelist = retDoc.GetElementsByTagName("xBairro")
                        If Not nodelist Is Nothing Then
                            xBairro = nodelist(0).InnerText
                        End If
                    Catch ex As Exception
                    End Try

                    'cMun
                    Try
                        nodelist = retDoc.GetElementsByTagName("cMun")
                        If Not nodelist Is Nothing Then
                            cMun = nodelist(0).InnerText
                        End If
                    Catch ex As Exception
                    End Try

                    'xMun
                    Try
                        nodelist = retDoc.GetElementsByTagName("xMun")
                        If Not nodelist Is Nothing Then
                            xMun = nodelist(0).InnerText
                        End If
                    Catch ex As Exception
                    End Try

                    'CEP
                    Try
                        nodelist = retDoc.GetElementsByTagName("CEP")
                        If Not nodelist Is Nothing Then
                            ' As with every field read here, only the first matching element in
                            ' the fragment is used.
                            CEP = nodelist(0).InnerText
                        End If
                    Catch ex As Exception
                    End Try

                End If

            ElseIf CStat = 113 Then


            End If

            ' Reached for every numeric status, including those where no field was filled. True
            ' means a reply was received and its status read, not that the taxpayer was found.
            Return True

        Catch ex As Exception
            ' Assigning to the function name sets the return value. Control then runs to the end
            ' of the function, which returns False with the exception text in MsgErro.
            ConsultaCadastro = False
            MsgErro = ex.Message
        End Try

    End Function

    ''' <summary>
    ''' Maps the numeric state code to its two-letter abbreviation, which is used in the request's
    ''' UF element and in the IE tag choice. For example, 35 gives SP and 53 gives DF. Any code not
    ''' listed returns "", which leaves the UF element empty in the request.
    ''' </summary>
    Private Function PegaNomeUF(ByVal CodigoUF As Integer) As String
        Select Case CodigoUF
            Case 11
                Return "RO"
            Case 12
                Return "AC"
            Case 13
                Return "AM"
            Case 14
                Return "RR"
            Case 15
                Return "PA"
            Case 16
                Return "AP"
            Case 17
                Return "TO"
            Case 21
                Return "MA"
            Case 22
                Return "PI"
            Case 23
                Return "CE"
            Case 24
                Return "RN"
            Case 25
                Return "PB"
            Case 26
                Return "PE"
            Case 27
                Return "AL"
            Case 28
                Return "SE"
            Case 29
                Return "BA"
            Case 31
                Return "MG"
            Case 32
                Return "ES"
            Case 33
                Return "RJ"
            Case 35
                Return "SP"
            Case 41
                Return "PR"
            Case 42
                Return "SC"
            Case 43
                Return "RS"
            Case 50
                Return "MS"
            Case 51
                Return "MT"
            Case 52
                Return "GO"
            Case 53
                Return "DF"
            Case Else
                Return ""
        End Select
    End Function

#End Region

End Class
