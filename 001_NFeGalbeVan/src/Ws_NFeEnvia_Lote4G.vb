' Submits a batch file of invoices to the authorization service and keeps the receipt data.
' EnviaLote loads the file, reads the issuer CNPJ from the raw text to check the release code,
' obtains the certificate and resolves the address. It then sends the document as loaded and
' rebuilds the answer under a retEnviNFe root. From that root it reads cStat, xMotivo, an optional
' nRec and dhRecbto, reformatting the receipt time. Unlike the query classes, it puts the reason
' text in MsgRetorno rather than the whole XML.
Imports System.Xml
Imports System.Security.Cryptography.X509Certificates
<System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None)> Public Class Ws_NFeEnvia_Lote4G
    Implements INFeEnvia4

    Private mvarCstat As String 'local copy
    Private mvarMsgRetorno As String 'local copy
    Private mvarAmbiente As String 'local copy
    ''' <summary>
    ''' Not reset per call: if a response lacks nRec, Nrecibo keeps the value from an earlier call.
    ''' </summary>
    Private mvarNRecibo As String
    Private mvarMsgErro As String
    Private mvardhRecbto As String

    Property dhRecbto() As String Implements INFeEnvia4.dhRecbto
        Get
            dhRecbto = mvardhRecbto
        End Get
        Set(ByVal value As String)
            mvardhRecbto = value
        End Set
    End Property


    Property Nrecibo() As String Implements INFeEnvia4.Nrecibo
        Get
            Nrecibo = mvarNRecibo
        End Get
        Set(ByVal value As String)
            mvarNRecibo = value
        End Set
    End Property

    Property strAmbiente() As String Implements INFeEnvia4.strAmbiente
        Get
            strAmbiente = mvarAmbiente
        End Get
        Set(ByVal value As String)
            mvarAmbiente = value
        End Set
    End Property

    Property MsgRetorno() As String Implements INFeEnvia4.MsgRetorno
        Get
            MsgRetorno = mvarMsgRetorno
        End Get
        Set(ByVal value As String)
            mvarMsgRetorno = value
        End Set
    End Property

    Property MsgErro() As String Implements INFeEnvia4.MsgErro
        Get
            MsgErro = mvarMsgErro
        End Get
        Set(ByVal value As String)
            mvarMsgErro = value
        End Set
    End Property


    Property Cstat() As String Implements INFeEnvia4.Cstat
        Get
            Cstat = mvarCstat
        End Get
        Set(ByVal value As String)
            mvarCstat = value
        End Set
    End Property

    ''' <summary>
    ''' Returns True once cStat, xMotivo and dhRecbto are read. A wrong release code or a missing
    ''' certificate returns False before any request is sent.
    ''' </summary>
    Public Function EnviaLote(ByVal UF As MyEnum.C_UF, _
                              ByVal Ambiente As MyEnum.TP_Ambiente, _
                              ByVal TpCertificado As TipoCertificado, _
                              ByVal Certificado_A1 As String, _
                              ByVal SenhaCertificado_A1 As String, _
                              ByVal NomeCertificado_A3 As String, _
                              ByVal ArquivoLote As String, _
                              ByVal Contigencia As Boolean, _
                              ByVal IDLiberacao As String) As Boolean Implements INFeEnvia4.EnviaLote

        Dim XMLStr As String = ""
        ProtocoloWeb.GetTipoProtocolo(UF)

        Dim WsEnvia As New NFeRecepcao4.NFeAutorizacao4()

        Try



            Dim ReadXML As New XmlTextReader(ArquivoLote)
            Dim Cnpj As String
            Dim XMLDoc As New XmlDocument

            ' Finally closes the reader even when the file is not well-formed; the exception still
            ' reaches the outer Catch.
            Try
                XMLDoc.Load(ReadXML)
            Finally
                ReadXML.Close()
            End Try

            '//Verifica a Liberação do Software
            '//--------------------------------------------------------------------------
            Dim TrechoEmit As String = Mid(XMLDoc.InnerXml, InStr(XMLDoc.InnerXml, "<emit>", CompareMethod.Text), 40)
            ' The CNPJ is found by text position, not by XML parsing: the code takes a
            ' 40-character slice starting at the emit tag, then the 14 characters after the CNPJ
            ' tag. For example, if emit starts at 500, the slice covers 500 to 539, and with CNPJ
            ' at slice position 7 the result is slice positions 13 to 26. A file without emit
            ' makes InStr return 0, Mid rejects start 0, and the call fails through the outer
            ' Catch.
            Cnpj = Mid(TrechoEmit, InStr(TrechoEmit, "<CNPJ>", CompareMethod.Text) + 6, 14)
            ' The supplied code must equal the one mdlGeral.CodigoLiberacao derives from that
            ' CNPJ.
            If IDLiberacao <> mdlGeral.CodigoLiberacao(Cnpj) Then
                MsgErro = "Código de Liberação Inválido"
                Return False
            End If


            '//Prepara o Certificado Digital
            '//-----------------------------------------------------------
            Dim Certificado As New X509Certificate2

            Certificado = CertificadoDigitalNFe.GetCertificadoDigital(TpCertificado, _
                                                                      Certificado_A1, _
                                                                      SenhaCertificado_A1, _
                                                                      NomeCertificado_A3, _
                                                                      False, _
                                                                      MsgErro)

            ' Exits with the default False before any request is made.
            If Certificado Is Nothing Then
                Exit Function
            End If


            Try

                WsEnvia.Url = EnderecoWsNFe.GetEnderecoWsNFe(MyEnum.TpServico.TpNFeAutorizacao, Ambiente, UF, Contigencia)

            Catch ex As Exception

                Throw New Exception("Endereço de WebService 4.0 ainda não disponível para essa UF")

            End Try


            '//Adiciona o Certificado Digital a Requisição
            '//-----------------------------------------------------------
            WsEnvia.ClientCertificates.Add(Certificado)


            ' The loaded document is sent unchanged. The response children lose their namespace
            ' declarations and are wrapped once under a retEnviNFe root that declares it.
            XMLStr = WsEnvia.nfeAutorizacaoLote(XMLDoc).InnerXml
            XMLStr = XMLStr.Replace(" xmlns=""http://www.portalfiscal.inf.br/nfe""", "")

            XMLStr = "<retEnviNFe versao=""4.00"" xmlns=""http://www.portalfiscal.inf.br/nfe"">" & XMLStr
            XMLStr &= "</retEnviNFe>"


            Dim xmlRetorno As New XmlDocument
            xmlRetorno.LoadXml(XMLStr)

            Dim ElemList As XmlNodeList

            'Status do Envio
            ElemList = xmlRetorno.GetElementsByTagName("cStat")
            Me.Cstat = ElemList(0).InnerText

            'Status do Envio
            ElemList = xmlRetorno.GetElementsByTagName("xMotivo")
            Me.MsgRetorno = ElemList(0).InnerText

            ' A response without nRec leaves Nrecibo unchanged, since the error is swallowed.
            Try
                'Status do Envio
                ElemList = xmlRetorno.GetElementsByTagName("nRec")
                Me.Nrecibo = ElemList(0).InnerText
            Catch ex As Exception

            End Try

            'DATA da autoriação
            ElemList = xmlRetorno.GetElementsByTagName("dhRecbto")
            ' dhRecbto is required: if it is missing, the call returns False even though Cstat and
            ' MsgRetorno were already set. The T separator is replaced by a space before CDate
            ' parses the value, which is stored as day/month/year with 24-hour time.
            Me.dhRecbto = ElemList(0).InnerText
            Me.dhRecbto = Me.dhRecbto.Replace("T", " ")
            Me.dhRecbto = Format(CDate(Me.dhRecbto), "dd/MM/yyyy HH:mm:ss")


            xmlRetorno = Nothing

            Return True

        Catch ex As Exception
            ' MsgRetorno is appended on a new line. It holds this call's xMotivo if that line was
            ' reached, and otherwise whatever an earlier call left.
            MsgErro = ex.Message & vbNewLine & MsgRetorno
            Return False

        End Try

    End Function

End Class
