' Queries the situation of one electronic invoice by its access key through a SOAP proxy and
' exposes the parsed answer through string properties. Consulta obtains the client certificate,
' resolves the service address, builds a consSitNFe request and sends it. It then rebuilds the
' response under a single namespaced root and reads the status, environment and optional event
' fields from it. All results live in instance fields, so a caller runs Consulta first and reads
' the properties afterwards. Failures inside its main Try end as a False return with the exception
' text in MsgErro.
Imports System.Xml
Imports System.Security
Imports System.Security.Cryptography.X509Certificates
Imports System.Text

<System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None)> Public Class WS_Consulta_NFe4G
    Implements IConsultaNFe4

    ''' <summary>
    ''' Backing fields for the results. Consulta writes them but never clears them first, so a
    ''' failed call can leave values from a previous one in place.
    ''' </summary>
    Private mvarCstat As String
    Private mvarMsgRetorno As String
    Private mvarAmbiente As String
    Private mvarMsgErro As String
    Private mvarMotivo As String

    ''' <summary>
    ''' Event data copied from the response. Evento_Retorno holds the extracted procEventoNFe block,
    ''' and the others hold the text of single elements.
    ''' </summary>
    Private mvarEvento_Retorno As String
    Private mvarEvento_cOrgao As String
    Private mvarEvento_DataHora As String
    Private mvarEvento_Tipo As String
    Private mvarEvento_Sequencial As String
    Private mvarEvento_Descricao As String
    Private mvarEvento_Correcao As String
    Private mvarEvento_nAutorizacao As String
    Private mvarEvento_Versao As String

    Property Evento_Versao() As String Implements IConsultaNFe4.Evento_Versao
        Get
            Evento_Versao = mvarEvento_Versao
        End Get
        Set(ByVal value As String)
            mvarEvento_Versao = value
        End Set
    End Property

    Property Evento_NAutorizacao() As String Implements IConsultaNFe4.Evento_NAutorizacao
        Get
            Evento_NAutorizacao = mvarEvento_nAutorizacao
        End Get
        Set(ByVal value As String)
            mvarEvento_nAutorizacao = value
        End Set
    End Property

    Property Evento_Correcao() As String Implements IConsultaNFe4.Evento_Correcao
        Get
            Evento_Correcao = mvarEvento_Correcao
        End Get
        Set(ByVal value As String)
            mvarEvento_Correcao = value
        End Set
    End Property


    Property Evento_Descricao() As String Implements IConsultaNFe4.Evento_Descricao
        Get
            Evento_Descricao = mvarEvento_Descricao
        End Get
        Set(ByVal value As String)
            mvarEvento_Descricao = value
        End Set
    End Property


    Property Evento_Sequencial() As String Implements IConsultaNFe4.Evento_Sequencial
        Get
            Evento_Sequencial = mvarEvento_Sequencial
        End Get
        Set(ByVal value As String)
            mvarEvento_Sequencial = value
        End Set
    End Property


    Property Evento_Tipo() As String Implements IConsultaNFe4.Evento_Tipo
        Get
            Evento_Tipo = mvarEvento_Tipo
        End Get
        Set(ByVal value As String)
            mvarEvento_Tipo = value
        End Set
    End Property


    Property Evento_DataHora() As String Implements IConsultaNFe4.Evento_DataHora
        Get
            Evento_DataHora = mvarEvento_DataHora
        End Get
        Set(ByVal value As String)
            mvarEvento_DataHora = value
        End Set
    End Property


    Property Evento_cOrgao() As String Implements IConsultaNFe4.Evento_cOrgao
        Get
            Evento_cOrgao = mvarEvento_cOrgao
        End Get
        Set(ByVal value As String)
            mvarEvento_cOrgao = value
        End Set
    End Property


    Property Evento_Retorno() As String Implements IConsultaNFe4.Evento_Retorno
        Get
            Evento_Retorno = mvarEvento_Retorno
        End Get
        Set(ByVal value As String)
            mvarEvento_Retorno = value
        End Set
    End Property


    Property Motivo() As String Implements IConsultaNFe4.Motivo
        Get
            Motivo = mvarMotivo
        End Get
        Set(ByVal value As String)
            mvarMotivo = value
        End Set
    End Property

    Property MsgErro() As String Implements IConsultaNFe4.MsgErro
        Get
            MsgErro = mvarMsgErro
        End Get
        Set(ByVal value As String)
            mvarMsgErro = value
        End Set
    End Property

    Property strAmbiente() As String Implements IConsultaNFe4.strAmbiente
        Get
            strAmbiente = mvarAmbiente
        End Get
        Set(ByVal value As String)
            mvarAmbiente = value
        End Set
    End Property

    Property MsgRetorno() As String Implements IConsultaNFe4.MsgRetorno
        Get
            MsgRetorno = mvarMsgRetorno
        End Get
        Set(ByVal value As String)
            mvarMsgRetorno = value
        End Set
    End Property

    Property Cstat() As String Implements IConsultaNFe4.Cstat
        Get
            Cstat = mvarCstat
        End Get
        Set(ByVal value As String)
            mvarCstat = value
        End Set
    End Property

    ''' <summary>
    ''' Returns True once the response parses and xMotivo, tpAmb and cStat are found. Any exception
    ''' in the main block returns False with its message in MsgErro. A missing certificate returns
    ''' the default False without calling the service.
    ''' </summary>
    Public Function Consulta(ByVal UF As MyEnum.C_UF, _
                             ByVal Chave As String, _
                             ByVal Ambiente As MyEnum.TP_Ambiente, _
                             ByVal TpCertificado As TipoCertificado, _
                             ByVal ArquivoCertificado_A1 As String, _
                             ByVal SenhaCertificado_A1 As String, _
                             ByVal NomeCertificado_A3 As String, _
                             ByVal Contigencia As Boolean _
                             ) As Boolean Implements IConsultaNFe4.Consulta

        Dim XMLStr As String = ""
        ' Runs for the given state before the proxy and certificate are set up; any return value
        ' is discarded.
        ProtocoloWeb.GetTipoProtocolo(UF)


        Dim Inicio As Integer
        Dim Fim As Integer

        Dim WsNFeConsulta As New NFeConsulta4.NfeConsulta4()

        Try


            Dim Serie As Integer = Mid(Chave, 23, 3)



            '//Prepara o Certificado Digital
            '//-----------------------------------------------------------
            Dim Certificado As New X509Certificate2

            Certificado = CertificadoDigitalNFe.GetCertificadoDigital(TpCertificado, _
                                                                      ArquivoCertificado_A1, _
                                                                      SenhaCertificado_A1, _
                                                                      NomeCertificado_A3, _
                                                                      False, _
                                                                      MsgErro)


            ' With no certificate the function exits before contacting the service, returning the
            ' Boolean default False.
            If Certificado Is Nothing Then
                Exit Function
            End If


            Try


                ' The address depends on the service type, environment, state and contingency
                ' flag. Any lookup failure is replaced by a fixed message, which the outer Catch
                ' copies into MsgErro, so the original exception text is lost.
                WsNFeConsulta.Url = EnderecoWsNFe.GetEnderecoWsNFe(MyEnum.TpServico.TpNFeConsultaProtocolo, Ambiente, UF, Contigencia)

            Catch ex As Exception

                Throw New Exception("Endereço de WebService 4.0 ainda não disponível para essa UF")

            End Try


            Dim dadosXML As New XmlDocument()

            ' The key is inserted verbatim and the environment as the enum's integer value. A key
            ' containing markup characters makes LoadXml throw, which ends in False.
            dadosXML.LoadXml("<?xml version=""1.0"" encoding=""UTF-8"" ?>" & _
                             "<consSitNFe xmlns=""http://www.portalfiscal.inf.br/nfe"" versao=""4.00"">" & _
                             "<tpAmb>" & CInt(Ambiente) & "</tpAmb>" & _
                             "<xServ>CONSULTAR</xServ>" & _
                             "<chNFe>" & Chave & "</chNFe>" & _
                             "</consSitNFe>")

            '//Adiciona o Certificado Digital a Requisição
            '//-----------------------------------------------------------
            WsNFeConsulta.ClientCertificates.Add(Certificado)


            ' InnerXml keeps only the children of the returned node, and the Replace removes every
            ' declaration of the namespace from them. The next two lines wrap them in a
            ' retConsSitNFe root that declares it once, so the children inherit it and the plain
            ' tag-name lookups below still match.
            XMLStr = WsNFeConsulta.nfeConsultaNF(dadosXML).InnerXml
            XMLStr = XMLStr.Replace(" xmlns=""http://www.portalfiscal.inf.br/nfe""", "")
            XMLStr = "<retConsSitNFe versao=""4.00"" xmlns=""http://www.portalfiscal.inf.br/nfe"">" & XMLStr
            XMLStr &= "</retConsSitNFe>"


            '//O objetivo aqui é separar o protocolo do retorno, para que ele possa ser gravado junto a NFe ao ser impresso
            '//----------------------------------------------
            Inicio = InStr(XMLStr, "<procEventoNFe Versao=", CompareMethod.Text)
            Fim = InStr(XMLStr, "</procEventoNFe>", CompareMethod.Text)
            ' InStr is 1-based and case-insensitive here. For example, with the opening tag at 100
            ' and the closing tag at 900, Mid copies 800 characters, from the start of the opening
            ' tag to just before the closing tag, and the closing tag is then appended. If either
            ' tag is missing, the block is set empty so no earlier value survives.
            If Inicio > 0 And Fim > 0 Then
                Evento_Retorno = Mid(XMLStr, Inicio, Fim - Inicio)
                Evento_Retorno &= "</procEventoNFe>"
            Else
                Evento_Retorno = ""
            End If


            dadosXML = Nothing

            ' MsgRetorno receives the whole rebuilt XML, not just the reason text, and it is
            ' stored before parsing.
            MsgRetorno = XMLStr


            Dim xmlRetorno As New XmlDocument
            ' Parsing the rebuilt string also checks it; malformed content throws into the outer
            ' Catch.
            xmlRetorno.LoadXml(XMLStr)

            Dim ElemList As XmlNodeList

            'Status do Envio
            ElemList = xmlRetorno.GetElementsByTagName("xMotivo")
            ' Each lookup takes the first match in document order. A missing element makes this
            ' line throw, ending in False.
            Me.Motivo = ElemList(0).InnerText


            ElemList = xmlRetorno.GetElementsByTagName("tpAmb")
            Me.strAmbiente = ElemList(0).InnerText

            'Status do Envio
            ElemList = xmlRetorno.GetElementsByTagName("cStat")
            ' Only the first cStat in document order is taken, even if later elements carry one
            ' too.
            Me.Cstat = ElemList(0).InnerText


            ' Event fields are optional. They start empty, and the first missing one silently ends
            ' this block, so it and the later fields stay empty.
            Me.Evento_cOrgao = "" : Me.Evento_DataHora = "" : Me.Evento_Tipo = "" : Me.Evento_Sequencial = "" : Me.Evento_Versao = "" : Me.Evento_Descricao = "" : Me.Evento_Correcao = ""
            ' These lookups search the whole response, not only the extracted Evento_Retorno
            ' block.
            Try


                ElemList = xmlRetorno.GetElementsByTagName("cOrgao")
                Me.Evento_cOrgao = ElemList(0).InnerText


                ElemList = xmlRetorno.GetElementsByTagName("dhEvento")
                Me.Evento_DataHora = ElemList(0).InnerText

                ElemList = xmlRetorno.GetElementsByTagName("tpEvento")
                Me.Evento_Tipo = ElemList(0).InnerText

                ElemList = xmlRetorno.GetElementsByTagName("nSeqEvento")
                Me.Evento_Sequencial = ElemList(0).InnerText

                ElemList = xmlRetorno.GetElementsByTagName("verEvento")
                Me.Evento_Versao = ElemList(0).InnerText

                ElemList = xmlRetorno.GetElementsByTagName("descEvento")
                Me.Evento_Descricao = ElemList(0).InnerText

                ElemList = xmlRetorno.GetElementsByTagName("xCorrecao")
                Me.Evento_Correcao = ElemList(0).InnerText


            Catch ex As Exception

            End Try


            ' Reached only after the three required fields were read; the event fields may still
            ' be partly empty.
            Return True

        Catch ex As Exception
            ' MsgErro receives only the message. The other fields keep whatever was assigned
            ' before the failure.
            Consulta = False
            MsgErro = ex.Message
        End Try

    End Function

End Class
