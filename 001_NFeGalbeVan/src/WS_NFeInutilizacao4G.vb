' Requests that a range of invoice numbers be voided. Inutilizar composes an inutNFe request,
' writes it to nfeInut.xml in the destination folder, passes that path to the signer, reads the
' file back and sends it with the client certificate. The parameters are normalized before the
' Try, so a bad number, year or series throws to the caller instead of returning False. After the
' call, MsgRetorno holds the rebuilt response XML, strAmbiente and Cstat hold its first tpAmb and
' cStat, and MsgErro holds any failure text.
Imports System.Xml
Imports System.Security
Imports System.Security.Cryptography.X509Certificates
Imports System.Text
Imports System.IO

<System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None)> Public Class WS_NFeInutilizacao4G
    Implements INFeInutilizacao4

    Private mvarCstat As String 'local copy
    Private mvarMsgRetorno As String 'local copy
    Private mvarAmbiente As String 'local copy
    Private mvarMsgErro As String

    Property MsgErro() As String Implements INFeInutilizacao4.MsgErro
        Get
            MsgErro = mvarMsgErro
        End Get
        Set(ByVal value As String)
            mvarMsgErro = value
        End Set
    End Property

    Property strAmbiente() As String Implements INFeInutilizacao4.strAmbiente
        Get
            strAmbiente = mvarAmbiente
        End Get
        Set(ByVal value As String)
            mvarAmbiente = value
        End Set
    End Property

    Property MsgRetorno() As String Implements INFeInutilizacao4.MsgRetorno
        Get
            MsgRetorno = mvarMsgRetorno
        End Get
        Set(ByVal value As String)
            mvarMsgRetorno = value
        End Set
    End Property

    Property Cstat() As String Implements INFeInutilizacao4.Cstat
        Get
            Cstat = mvarCstat
        End Get
        Set(ByVal value As String)
            mvarCstat = value
        End Set
    End Property

    Public Function Inutilizar(ByVal PastaDestino As String, _
                               ByVal UF As Integer, _
                               ByVal Cnpj As String, _
                               ByVal Ano As String, _
                               ByVal Modelo As String, _
                               ByVal Serie As String, _
                               ByVal NumeroInicial As String, _
                               ByVal NumeroFinal As String, _
                               ByVal Justificativa As String, _
                               ByVal Ambiente As MyEnum.TP_Ambiente, _
                               ByVal TpCertificado As TipoCertificado, _
                               ByVal ArquivoCertificado_A1 As String, _
                               ByVal SenhaCertificado_A1 As String, _
                               ByVal NomeCertificado_A3 As String, _
                               ByVal Contigencia As Boolean, _
                               ByVal IDLiberacao As String) As Boolean Implements INFeInutilizacao4.Inutilizar

        Dim valor As String

        ' The identifier uses zero-padded fields, with numbers padded to 9 digits and the series
        ' to 3; NumeroInicial 123 becomes 000000123 and Serie 1 becomes 001. CDate parses the
        ' first of January of the given year, and yy keeps its last two digits. UF is concatenated
        ' as its number, so the order is UF, year, CNPJ, model, series, first number and last
        ' number.
        NumeroInicial = Format(CLng(NumeroInicial), "000000000")
        NumeroFinal = Format(CLng(NumeroFinal), "000000000")
        Ano = Format(CDate("01/01/" & Ano), "yy")
        Cnpj = RemoveNaoNumericos(Cnpj)
        Serie = Format(CInt(Serie), "000")
        Dim ID As String = UF & Ano & Cnpj & Modelo & Serie & NumeroInicial & NumeroFinal


        Dim xmlDados As New XmlDocument
        Dim Retorno As String = ""
        ProtocoloWeb.GetTipoProtocolo(UF)
        Dim WsNFeInutiliza As New NfeInutilizacao4.NFeInutilizacao4()


        Try

            ' After the identifier is built, the values are reformatted without padding for the
            ' element bodies: 000000123 becomes 123 and 001 becomes 1. The ID keeps the padded
            ' form.
            NumeroInicial = Format(CLng(NumeroInicial), "0")
            NumeroFinal = Format(CLng(NumeroFinal), "0")
            Serie = Format(CLng(Serie), "0")

            valor = "<?xml version=""1.0"" encoding=""UTF-8"" ?>"
            valor &= "<inutNFe xmlns=""http://www.portalfiscal.inf.br/nfe"" versao=""4.00"">"
            valor &= "<infInut Id=""ID" & ID & """>"
            valor &= "<tpAmb>" & CInt(Ambiente) & "</tpAmb>"
            valor &= "<xServ>INUTILIZAR</xServ>"
            valor &= "<cUF>" & UF & "</cUF>"
            valor &= "<ano>" & Ano & "</ano>"
            valor &= "<CNPJ>" & Cnpj & "</CNPJ>"
            valor &= "<mod>" & Modelo & "</mod>"
            valor &= "<serie>" & Serie & "</serie>"
            valor &= "<nNFIni>" & NumeroInicial & "</nNFIni>"
            valor &= "<nNFFin>" & NumeroFinal & "</nNFFin>"
            ' Only the justification is escaped; the other values go in as formatted above.
            valor &= "<xJust>" & System.Security.SecurityElement.Escape(Justificativa) & "</xJust>"
            valor &= "</infInut>"
            valor &= "</inutNFe>"


            '//Deleta o Arquivo de Pedido de Inutilização caso Exista
            '//-------------------------------------------------------------------
            Dim arq As String = PastaDestino & "\nfeInut.xml"

            ' The file name is fixed, so calls sharing a destination folder use the same file. Any
            ' earlier copy is removed first.
            If File.Exists(arq) = True Then
                File.Delete(arq)
            End If

            '//Cria um arquivo XML de Pedido de Inutilização e Salva
            '//--------------------------------------------------------------
            Dim objWriter As New StreamWriter(arq, False)
            ' The False argument opens the file for overwrite. StreamWriter writes UTF-8, which
            ' matches the declaration in the text.
            objWriter.WriteLine(valor)
            objWriter.Close()

            '//Chama Rotina para Assinar Arquivo XML
            '//--------------------------------------------
            Dim xmlnotaeletronica As New NF_Eletronica

            ' The request sent is whatever arq holds after the signer returns, since the file is
            ' read back below. A False result stops here with a fixed message.
            If xmlnotaeletronica.Assinar(arq, TipoUri.infInut, TpCertificado, ArquivoCertificado_A1, SenhaCertificado_A1, NomeCertificado_A3, IDLiberacao) = False Then
                MsgErro = "Falha na Assinatura do Arquivo"
                Return False
            End If


            Dim ReadXML As New XmlTextReader(arq)
            Dim XMLDoc As New XmlDocument

            XMLDoc.Load(ReadXML)
            ReadXML.Close()


            '//Prepara o Certificado Digital
            '//-----------------------------------------------------------
            Dim Certificado As New X509Certificate2

            Certificado = CertificadoDigitalNFe.GetCertificadoDigital(TpCertificado, _
                                                                      ArquivoCertificado_A1, _
                                                                      SenhaCertificado_A1, _
                                                                      NomeCertificado_A3, _
                                                                      False, _
                                                                      MsgErro)


            ' Without a certificate the function exits with the default False, after the file has
            ' already been written and signed.
            If Certificado Is Nothing Then
                Exit Function
            End If


            Try

                ' Any address lookup failure is replaced by a fixed message, which the outer Catch
                ' copies into MsgErro.
                WsNFeInutiliza.Url = EnderecoWsNFe.GetEnderecoWsNFe(MyEnum.TpServico.TpNFeInutilizacao, Ambiente, UF, Contigencia)

            Catch ex As Exception

                Throw New Exception("Endereço de WebService 4.0 ainda não disponível para essa UF")

            End Try


            ' xmlDados is filled from the signed document's markup and becomes the request body.
            xmlDados.LoadXml(XMLDoc.InnerXml)

            WsNFeInutiliza.ClientCertificates.Add(Certificado)


            ' Namespace declarations are removed from the returned children and declared once on
            ' the rebuilt retInutNFe root, so the tag-name lookups below match.
            Retorno = WsNFeInutiliza.nfeInutilizacaoNF(xmlDados).InnerXml
            Retorno = Retorno.Replace(" xmlns=""http://www.portalfiscal.inf.br/nfe""", "")
            Retorno = "<retInutNFe versao=""4.00"" xmlns=""http://www.portalfiscal.inf.br/nfe"">" & Retorno
            Retorno &= "</retInutNFe>"


            ' Stored before parsing, so the full response survives a failed lookup.
            MsgRetorno = Retorno


            Dim xmlRetorno As New XmlDocument
            xmlRetorno.LoadXml(Retorno)

            Dim ElemList As XmlNodeList

            'Status do Envio
            ElemList = xmlRetorno.GetElementsByTagName("tpAmb")
            Me.strAmbiente = ElemList(0).InnerText

            'Status do Envio
            ElemList = xmlRetorno.GetElementsByTagName("cStat")
            ' Only the first tpAmb and cStat are taken. If either is missing, the access throws
            ' and the call returns False.
            Me.Cstat = ElemList(0).InnerText


            Inutilizar = True

        Catch ex As Exception

            Inutilizar = False
            MsgErro = ex.Message

        End Try

    End Function


End Class
