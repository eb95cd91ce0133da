Imports System.Xml
Imports System.Security.Cryptography.X509Certificates

Namespace NFeStatus4G
''' <summary>
''' Classe WS_NfeStatus4G responsável pela consulta do status do serviço da NF-e, layout 4.00.
''' </summary>
<System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None)> _
Public Class WS_NfeStatus4G
    Implements INFeStatus4

    ''' <summary>
    ''' These fields back the interface properties, and Consultar fills them by name. Nothing clears
    ''' them, so a call that fails early leaves values from an earlier call in place.
    ''' </summary>
    Private mvarCstat As String
    Private mvarMsgRetorno As String
    Private mvarAmbiente As String
    Private mvarMsgErro As String
    ''' <summary>
    ''' Consultar sets this before the web call, so it holds the expiry date even when the request
    ''' that follows fails.
    ''' </summary>
    Private mvarVencimento_Certificado As String
    Private mvarstrVersao As String
    Private mvarcUF As String
    ''' <summary>
    ''' This holds the dd/MM/yyyy HH:mm:ss form built by Consultar, not the raw text from the reply.
    ''' </summary>
    Private mvardhRecbto As String
    Private mvartMed As String

    Public Property strVersao() As String Implements INFeStatus4.strVersao
        Get
            strVersao = mvarstrVersao
        End Get
        Set(value As String)
            mvarstrVersao = value
        End Set
    End Property

    Public Property codUF() As String Implements INFeStatus4.codUF
        Get
            codUF = mvarcUF
        End Get
        Set(value As String)
            mvarcUF = value
        End Set
    End Property

    Public Property dhRecbto() As String Implements INFeStatus4.dhRecbto
        Get
            dhRecbto = mvardhRecbto
        End Get
        Set(value As String)
            mvardhRecbto = value
        End Set
    End Property

    Public Property tMed() As String Implements INFeStatus4.tMed
        Get
            tMed = mvartMed
        End Get
        Set(value As String)
            mvartMed = value
        End Set
    End Property

    Public Property Vencimento_Certificado() As String Implements INFeStatus4.Vencimento_Certificado
        Get
            Vencimento_Certificado = mvarVencimento_Certificado
        End Get
        Set(value As String)
            mvarVencimento_Certificado = value
        End Set
    End Property

    Public Property MsgErro() As String Implements INFeStatus4.MsgErro
        Get
            MsgErro = mvarMsgErro
        End Get
        Set(value As String)
            mvarMsgErro = value
        End Set
    End Property

    Public Property strAmbiente() As String Implements INFeStatus4.strAmbiente
        Get
            strAmbiente = mvarAmbiente
        End Get
        Set(value As String)
            mvarAmbiente = value
        End Set
    End Property

    Public Property MsgRetorno() As String Implements INFeStatus4.MsgRetorno
        Get
            MsgRetorno = mvarMsgRetorno
        End Get
        Set(value As String)
            mvarMsgRetorno = value
        End Set
    End Property

    Public Property Cstat() As String Implements INFeStatus4.Cstat
        Get
            Cstat = mvarCstat
        End Get
        Set(value As String)
            mvarCstat = value
        End Set
    End Property

    ''' <summary>
    ''' Returns True once the reply was read into the properties; False with MsgErro set otherwise.
    ''' </summary>
    Public Function StatusServico(ByVal UF As MyEnum.C_UF, ByVal Ambiente As MyEnum.TP_Ambiente, ByVal TpCertificado As TipoCertificado, ByVal ArquivoCertificado_A1 As String, ByVal SenhaCertificado_A1 As String, ByVal NomeCertificado_A3 As String, ByVal Contigencia As Boolean, ByVal AlertaCertificado As Boolean) As Boolean Implements INFeStatus4.StatusServico
        ' The NFe address table gives the status URL here, while WS_NfceStatus4G passes its own
        ' table's URL to the same Consultar.
        Return Consultar(Me, EnderecoWsNFe.GetEnderecoWsNFe(MyEnum.TpServico.TpNFeStatusServico, Ambiente, UF, Contigencia),
                         UF, Ambiente, TpCertificado, ArquivoCertificado_A1, SenhaCertificado_A1, NomeCertificado_A3, AlertaCertificado)
    End Function

    ''' <summary>
    ''' The 4.00 status call shared with WS_NfceStatus4G: Status is the class whose result
    ''' properties are filled (late bound), Url the address of the service.
    ''' </summary>
    Friend Shared Function Consultar(ByVal Status As Object, ByVal Url As String, ByVal UF As MyEnum.C_UF, ByVal Ambiente As MyEnum.TP_Ambiente, ByVal TpCertificado As TipoCertificado, ByVal ArquivoCertificado_A1 As String, ByVal SenhaCertificado_A1 As String, ByVal NomeCertificado_A3 As String, ByVal AlertaCertificado As Boolean) As Boolean
        ' GetCertificadoDigital fills this ByRef when it returns Nothing.
        Dim MsgErro As String = ""
        Dim Servico As New NFeStatusServico4.NFeStatusServico4
        Try
            GetTipoProtocolo(UF)

            Dim Certificado As X509Certificate2 = CertificadoDigitalNFe.GetCertificadoDigital(TpCertificado, ArquivoCertificado_A1, SenhaCertificado_A1, NomeCertificado_A3, AlertaCertificado, MsgErro)
            If Certificado Is Nothing Then
                ' Status is typed Object, so every property set on it binds by name at run time.
                ' Both status classes declare each property set here, and UTC is the only one
                ' reserved for the NFC-e class.
                Status.MsgErro = MsgErro
                Return False
            End If
            ' This is set before the request so the caller sees the expiry date even when the
            ' service call fails.
            Status.Vencimento_Certificado = Certificado.GetExpirationDateString()

            Servico.Url = Url

            Dim xmlStatusServico As New XmlDocument()
            ' Ambiente and UF are concatenated as their numeric enum values, and these must be the
            ' codes the consStatServ schema expects.
            xmlStatusServico.LoadXml("<?xml version=""1.0"" encoding=""UTF-8"" ?>" & _
                                     "<consStatServ xmlns=""http://www.portalfiscal.inf.br/nfe"" versao=""4.00"">" & _
                                     "<tpAmb>" & Ambiente & "</tpAmb>" & _
                                     "<cUF>" & UF & "</cUF>" & _
                                     "<xServ>STATUS</xServ></consStatServ>")

            ' The same certificate serves as the TLS client certificate of the SOAP call.
            Servico.ClientCertificates.Add(Certificado)
            ' InnerXml of the returned node is its children only, not the node itself.
            Dim strRetorno As String = Servico.nfeStatusServicoNF(xmlStatusServico).InnerXml
            ' Each child comes back declaring the namespace. The declarations are stripped and the
            ' children are wrapped in a single retConsStatServ that declares it once, for example
            ' <retConsStatServ ...><tpAmb>2</tpAmb>...</retConsStatServ>.
            strRetorno = strRetorno.Replace(" xmlns=""http://www.portalfiscal.inf.br/nfe""", "")
            strRetorno = "<retConsStatServ versao=""4.00"" xmlns=""http://www.portalfiscal.inf.br/nfe"">" & strRetorno & "</retConsStatServ>"

            Dim xmlDoc As New XmlDocument
            xmlDoc.LoadXml(strRetorno)

            ' If any of these five tags is missing, Item(0) is Nothing, so InnerText throws and
            ' the outer Catch returns False.
            Status.strAmbiente = xmlDoc.GetElementsByTagName("tpAmb").Item(0).InnerText
            Status.strVersao = xmlDoc.GetElementsByTagName("verAplic").Item(0).InnerText
            Status.Cstat = xmlDoc.GetElementsByTagName("cStat").Item(0).InnerText
            Status.MsgRetorno = xmlDoc.GetElementsByTagName("xMotivo").Item(0).InnerText
            Status.codUF = xmlDoc.GetElementsByTagName("cUF").Item(0).InnerText

            ' dhRecbto (with its UTC offset in the last six characters) and tMed may be absent.
            Try
                Dim Recebimento As String = xmlDoc.GetElementsByTagName("dhRecbto").Item(0).InnerText
                ' For example, from "2019-05-10T14:30:00-03:00" this keeps "-03:00".
                If TypeOf Status Is INFCeStatus4G Then Status.UTC = Right(Recebimento, 6)
                ' Replacing the T with a space lets CDate read the date and time, and the value is
                ' then rewritten day-first.
                Status.dhRecbto = Format(CDate(Recebimento.Replace("T", " ")), "dd/MM/yyyy HH:mm:ss")

                ' tMed shares the inner Try with dhRecbto, so a missing or unreadable dhRecbto
                ' leaves tMed unset as well.
                Status.tMed = xmlDoc.GetElementsByTagName("tMed").Item(0).InnerText
            Catch ex As Exception
            End Try

            ' True only means the reply was parsed; the service's own verdict is in Cstat and
            ' MsgRetorno.
            Return True
        Catch ex As Exception
            ' Certificate, network, SOAP and parse failures all end here with the exception text.
            Status.MsgErro = ex.Message
            Return False
        End Try
    End Function

End Class
End Namespace
