' Asks the authorization service for the outcome of a previously submitted batch, identified by
' its receipt number, and keeps the status fields. Consulta checks the receipt length, obtains the
' certificate and resolves the address. It then sends a consReciNFe request, rebuilds the response
' under a retConsReciNFe root and reads tpAmb and cStat from it. Callers read the properties after
' the call; they are not reset between calls.
Imports System.Xml
Imports System.Security
Imports System.Security.Cryptography.X509Certificates
Imports System.Text


<System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None)> Public Class WS_NFeConsulta_Lote4G
    Implements INFeConsultaLote4

    Private mvarCstat As String
    Private mvarMsgRetorno As String
    Private mvarAmbiente As String
    Private mvarMsgErro As String

    Property MsgErro() As String Implements INFeConsultaLote4.MsgErro
        Get
            MsgErro = mvarMsgErro
        End Get
        Set(ByVal value As String)
            mvarMsgErro = value
        End Set
    End Property

    Property strAmbiente() As String Implements INFeConsultaLote4.strAmbiente
        Get
            strAmbiente = mvarAmbiente
        End Get
        Set(ByVal value As String)
            mvarAmbiente = value
        End Set
    End Property

    Property MsgRetorno() As String Implements INFeConsultaLote4.MsgRetorno
        Get
            MsgRetorno = mvarMsgRetorno
        End Get
        Set(ByVal value As String)
            mvarMsgRetorno = value
        End Set
    End Property

    Property Cstat() As String Implements INFeConsultaLote4.Cstat
        Get
            Cstat = mvarCstat
        End Get
        Set(ByVal value As String)
            mvarCstat = value
        End Set
    End Property

    ''' <summary>
    ''' Returns True after tpAmb and cStat are read. A failed step inside the Try gives False with
    ''' the exception message in MsgErro, and a missing certificate exits with the default False.
    ''' </summary>
    Public Function Consulta(ByVal UF As MyEnum.C_UF, _
                              ByVal NRecibo As String, _
                              ByVal Ambiente As MyEnum.TP_Ambiente, _
                              ByVal TpCertificado As TipoCertificado, _
                             ByVal ArquivoCertificado_A1 As String, _
                             ByVal SenhaCertificado_A1 As String, _
                             ByVal NomeCertificado_A3 As String, _
                             ByVal Contigencia As Boolean _
                             ) As Boolean Implements INFeConsultaLote4.Consulta

        ProtocoloWeb.GetTipoProtocolo(UF)
        Dim XMLStr As String

        Dim WsNFeConsulta As New NFeRetRecepcao4.NFeRetAutorizacao4

        Try

            ' Receipts must be exactly 15 characters: a 15-character value passes, while a 14- or
            ' 16-character one raises an error. A Nothing receipt throws on Length. Both cases
            ' reach the outer Catch, so MsgErro receives the error text.
            If NRecibo.Length <> 15 Then
                Err.Raise("001", "Lote", "Número do Lote é Inválido")
            End If

            '//Prepara o Certificado Digital
            '//-----------------------------------------------------------
            Dim Certificado As New X509Certificate2

            Certificado = CertificadoDigitalNFe.GetCertificadoDigital(TpCertificado, _
                                                                      ArquivoCertificado_A1, _
                                                                      SenhaCertificado_A1, _
                                                                      NomeCertificado_A3, _
                                                                      False, _
                                                                      MsgErro)

            If Certificado Is Nothing Then
                Exit Function
            End If


            Try

                ' Uses the result-of-authorization service type. Any lookup failure is replaced by
                ' a fixed message.
                WsNFeConsulta.Url = EnderecoWsNFe.GetEnderecoWsNFe(MyEnum.TpServico.TpNFeRetAutorizacao, Ambiente, UF, Contigencia)

            Catch ex As Exception

                Throw New Exception("Endereço de WebService 4.0 ainda não disponível para essa UF")
            End Try


            Dim dados As New XmlDocument()

            ' The receipt is inserted verbatim, and tpAmb is the enum's integer value.
            dados.LoadXml("<?xml version=""1.0"" encoding=""UTF-8"" ?>" & _
                             "<consReciNFe xmlns=""http://www.portalfiscal.inf.br/nfe"" versao=""4.00"">" & _
                             "<tpAmb>" & CInt(Ambiente) & "</tpAmb>" & _
                             "<nRec>" & NRecibo & "</nRec>" & _
                             "</consReciNFe>")

            '//Adiciona o Certificado Digital a Requisição
            '//-----------------------------------------------------------
            WsNFeConsulta.ClientCertificates.Add(Certificado)


            ' The namespace declarations are removed from the returned children and declared once
            ' on the rebuilt root, so the tag-name lookups below match by plain name.
            XMLStr = WsNFeConsulta.nfeRetAutorizacaoLote(dados).InnerXml
            XMLStr = XMLStr.Replace(" xmlns=""http://www.portalfiscal.inf.br/nfe""", "")
            XMLStr = "<retConsReciNFe versao=""4.00"" xmlns=""http://www.portalfiscal.inf.br/nfe"">" & XMLStr
            XMLStr &= "</retConsReciNFe>"

            ' Here MsgRetorno is the full rebuilt XML. It is stored before parsing, so it is kept
            ' even if parsing or a lookup fails.
            MsgRetorno = XMLStr

            dados = Nothing


            Dim ObjXMLDoc As New System.Xml.XmlDocument
            ObjXMLDoc.LoadXml(XMLStr)

            Dim xmlNode As XmlNodeList

            'Status do Envio
            xmlNode = ObjXMLDoc.GetElementsByTagName("tpAmb")
            strAmbiente = xmlNode(0).InnerText

            'Status do Envio
            xmlNode = ObjXMLDoc.GetElementsByTagName("cStat")
            ' Only the first cStat in document order is taken. A missing tpAmb or cStat throws and
            ' gives False.
            Cstat = xmlNode(0).InnerText


            Consulta = True

        Catch ex As Exception

            Consulta = False
            MsgErro = ex.Message

        End Try

    End Function


End Class
