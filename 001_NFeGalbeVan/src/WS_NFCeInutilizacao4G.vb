' Builds, signs and sends an inutNFe request for a range of NFC-e numbers and exposes the reply
' through four properties. Inutilizar formats the year, CNPJ, series and numbers, builds the
' infInut Id from them, and writes the request to nfeInut.xml in PastaDestino. It then has
' NF_Eletronica.Assinar sign that file, reads the file back and sends it with a separately chosen
' client certificate. The reply is rewrapped in retInutNFe and stored in MsgRetorno, and its first
' tpAmb and cStat are copied out. Failures inside the Try set MsgErro and return False.
Imports System.Xml
Imports System.Security.Cryptography.X509Certificates
Imports System.IO
Imports System.Text
Imports System.Web.Services

<System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None)> _
Public Class WS_NFCeInutilizacao4G
    Implements INFCeInutilizacao4G

    Private mvarCstat As String
    Private mvarMsgRetorno As String
    Private mvarAmbiente As String
    ''' <summary>
    ''' Written only on failure, so a True return can leave an earlier message in place.
    ''' </summary>
    Private mvarMsgErro As String

    Public Property MsgErro() As String Implements INFCeInutilizacao4G.MsgErro
        Get
            Return mvarMsgErro
        End Get
        Set(ByVal value As String)
            mvarMsgErro = value
        End Set
    End Property

    Public Property strAmbiente() As String Implements INFCeInutilizacao4G.strAmbiente
        Get
            Return mvarAmbiente
        End Get
        Set(ByVal value As String)
            mvarAmbiente = value
        End Set
    End Property

    Public Property MsgRetorno() As String Implements INFCeInutilizacao4G.MsgRetorno
        Get
            Return mvarMsgRetorno
        End Get
        Set(ByVal value As String)
            mvarMsgRetorno = value
        End Set
    End Property

    Public Property Cstat() As String Implements INFCeInutilizacao4G.Cstat
        Get
            Return mvarCstat
        End Get
        Set(ByVal value As String)
            mvarCstat = value
        End Set
    End Property

    ''' <summary>
    ''' PastaDestino must be a writable folder; nfeInut.xml there is replaced on every call and left
    ''' on disk afterwards.
    ''' </summary>
    Public Function Inutilizar(PastaDestino As String, UF As Integer, Cnpj As String, Ano As String, Modelo As String, Serie As String, NumeroInicial As String, NumeroFinal As String, Justificativa As String,
                               Ambiente As MyEnum.TP_Ambiente, TpCertificado As TipoCertificado, ArquivoCertificado_A1 As String,
                               SenhaCertificado_A1 As String, NomeCertificado_A3 As String, Contigencia As Boolean, ByVal IDLiberacao As String) As Boolean Implements INFCeInutilizacao4G.Inutilizar
        ' The numbers are padded to nine digits for the Id. These conversions sit before the Try,
        ' so non-numeric input throws to the caller instead of setting MsgErro.
        NumeroInicial = Format(CType(NumeroInicial, Long), "000000000")
        NumeroFinal = Format(CType(NumeroFinal, Long), "000000000")
        ' 01/01 reads the same whether the culture puts day or month first, so only the year
        ' matters, and yy keeps its last two digits.
        Ano = Format(CType("01/01/" & Ano, Date), "yy")
        Cnpj = mdlGeral.RemoveNaoNumericos(Cnpj)
        ' The series is padded to three digits for the Id.
        Serie = Format(CType(Serie, Integer), "000")

        ' Example: UF 35, a two-digit year, a 14-digit CNPJ, a two-character Modelo, Serie 1 and
        ' numbers 15 to 20 give UF, year, CNPJ, Modelo, 001, 000000015 and 000000020 joined, 41
        ' characters in all.
        Dim ID As String = CType(UF, String) & Ano & Cnpj & Modelo & Serie & NumeroInicial & NumeroFinal
        Dim xDoc As New XmlDocument
        Dim Retorno As String = ""
        Dim xml As String = ""

        GetTipoProtocolo(CType(UF, MyEnum.C_UF))

        Dim objNFe As New NfeInutilizacao4.NFeInutilizacao4
        Try
            ' The same values are rewritten without leading zeros for the XML fields: 000000015
            ' becomes 15 and 001 becomes 1, while the Id keeps the padded forms.
            NumeroInicial = Format(CType(NumeroInicial, Long), "0")
            NumeroFinal = Format(CType(NumeroFinal, Long), "0")
            Serie = Format(CType(Serie, Long), "0")

            xml = "<?xml version=" & Chr(34) & "1.0" & Chr(34) & " encoding=" & Chr(34) & "UTF-8" & Chr(34) & " ?>"
            xml = xml & "<inutNFe xmlns=" & Chr(34) & "http://www.portalfiscal.inf.br/nfe" & Chr(34) & " versao=" & Chr(34) & "4.00" & Chr(34) & ">"

            xml = xml & "<infInut Id=" & Chr(34) & "ID" & ID & Chr(34) & ">"
            ' Enum and integer values are written as their numeric text.
            xml = xml & "<tpAmb>" & CType(Ambiente, String) & "</tpAmb>"
            xml = xml & "<xServ>INUTILIZAR</xServ>"
            xml = xml & "<cUF>" & CType(UF, String) & "</cUF>"
            xml = xml & "<ano>" & Ano & "</ano>"
            xml = xml & "<CNPJ>" & Cnpj & "</CNPJ>"
            xml = xml & "<mod>" & Modelo & "</mod>"
            xml = xml & "<serie>" & Serie & "</serie>"
            xml = xml & "<nNFIni>" & NumeroInicial & "</nNFIni>"
            xml = xml & "<nNFFin>" & NumeroFinal & "</nNFFin>"
            ' The justification is escaped, turning &, <, >, quotes and apostrophes into entities
            ' so free text keeps the XML well-formed.
            xml = xml & "<xJust>" & System.Security.SecurityElement.Escape(Justificativa) & "</xJust>"

            xml = xml & "</infInut>"
            xml = xml & "</inutNFe>"

            ' grava o arquivo
            Dim arquivo As String = PastaDestino & "\nfeInut.xml"

            ' Any earlier request file is removed before the new one is written.
            If File.Exists(arquivo) Then File.Delete(arquivo)

            ' cria o arquivo xml
            Dim Tw As New System.IO.StreamWriter(arquivo, False)
            Tw.WriteLine(xml)
            Tw.Close()

            Dim aNfe As New NF_Eletronica

            ' Assinar receives the file path, and the code then reads that same path, so the
            ' signed form must be written back to nfeInut.xml. A False result stops before any
            ' certificate is loaded here.
            If Not aNfe.Assinar(arquivo, TipoUri.infInut, TpCertificado, ArquivoCertificado_A1, SenhaCertificado_A1, NomeCertificado_A3, IDLiberacao) Then
                MsgErro = "Falha na Assinatura do Arquivo"
                Return False
            End If
            Dim xmlReader As New XmlTextReader(arquivo)
            ' With no resolver, DTDs or external entities in the signed file are not fetched.
            xmlReader.XmlResolver = Nothing
            Dim xDocAssinado As New XmlDocument()

            xDocAssinado.Load(xmlReader)
            xmlReader.Close()

            Dim objCertificado As New X509Certificate2

            ' The certificate for the client connection is chosen again here, with the same A1 and
            ' A3 rules as in the other two classes. Any other TpCertificado leaves an empty
            ' certificate that is still attached.
            If TpCertificado = TipoCertificado.A1 Then
                If Not File.Exists(ArquivoCertificado_A1) Then
                    MsgErro = "Arquivo de Certificado não Encontrado (" & ArquivoCertificado_A1 & ")"
                    Return False
                End If

                objCertificado = New X509Certificate2(ArquivoCertificado_A1, SenhaCertificado_A1)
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
                    Dim signingCertificates As X509Certificate2Collection = collection.Find(X509FindType.FindByKeyUsage, X509KeyUsageFlags.DigitalSignature, False)

                    If NomeCertificado_A3 = "" Then
                        Dim scollection As X509Certificate2Collection = X509Certificate2UI.SelectFromCollection(signingCertificates,
                                                                                                                "Certificado(s) Digital(is) disponível(is)",
                                                                                                                "Selecione o Certificado Digital para uso no " & "Vallerel" & Chr(13) & Chr(10) &
                                                                                                                "                                                                                " & "Exemplo Sistemas (00) 5555-0100", X509SelectionFlag.SingleSelection)
                        If scollection.Count = 0 Then
                            objCertificado.Reset()
                            MsgErro = "Nenhum Certificado foi escolhido"
                            Return False
                        Else
                            objCertificado = scollection.Item(0)
                        End If
                    Else
                        Dim scollection As X509Certificate2Collection = signingCertificates.Find(X509FindType.FindBySubjectDistinguishedName, NomeCertificado_A3, False)
                        If scollection.Count = 0 Then
                            MsgErro = "O Certificado informado: " & Chr(13) & Chr(10) & "**//" & Chr(13) & Chr(10) & NomeCertificado_A3 & Chr(13) & Chr(10) & "**//" & Chr(13) & Chr(10) & "" & "É Inválido"
                            objCertificado.Reset()
                            Return False
                        Else
                            objCertificado = scollection.Item(0)
                            x509Store.Close()
                        End If
                    End If
                End If
            End If

            ' The integer UF is cast to the C_UF enum for the endpoint lookup, as it was for
            ' GetTipoProtocolo.
            objNFe.Url = EnderecoWSNFCe.GetEnderecoWsNFCe(MyEnum.TpServico.TpNFeInutilizacao, Ambiente, CType(UF, MyEnum.C_UF), Contigencia)

            ' The signed markup is copied into xDoc through its string form, and that copy is what
            ' gets sent.
            xDoc.LoadXml(xDocAssinado.InnerXml)

            objNFe.ClientCertificates.Add(objCertificado)

            ' Only the inner markup of the reply is kept; its NF-e default-namespace declarations
            ' are removed, and it is wrapped in a retInutNFe root declaring that namespace once.
            Retorno = objNFe.nfeInutilizacaoNF(xDoc).InnerXml
            'Grava os Dados da Inutilização

            Retorno = Retorno.Replace(" xmlns=" & Chr(34) & "http://www.portalfiscal.inf.br/nfe" & Chr(34), "")
            Retorno = "<retInutNFe versao=" & Chr(34) & "4.00" & Chr(34) & " xmlns=" & Chr(34) & "http://www.portalfiscal.inf.br/nfe" & Chr(34) & ">" & Retorno

            Retorno = Retorno & "</retInutNFe>"
            ' Set before parsing, so the raw reply is kept even if the lookups below fail.
            MsgRetorno = Retorno
            Dim xDocRetorno As New XmlDocument
            xDocRetorno.XmlResolver = Nothing
            xDocRetorno.LoadXml(Retorno)

            Dim NodeList As Xml.XmlNodeList

            ' The first tpAmb and cStat in document order are read; a missing one gives Nothing
            ' and throws into the Catch.
            NodeList = xDocRetorno.GetElementsByTagName("tpAmb")
            strAmbiente = NodeList(0).InnerText
            NodeList = xDocRetorno.GetElementsByTagName("cStat")
            Cstat = NodeList(0).InnerText

            Return True
            '*************************************************************************
        Catch ex As Exception
            MsgErro = ex.Message
            Return False
        End Try
    End Function

End Class
