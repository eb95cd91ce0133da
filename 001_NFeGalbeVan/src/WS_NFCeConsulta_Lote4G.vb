' Queries the status of an NFC-e batch by its receipt number and exposes the outcome through four
' string properties. Consulta picks a client certificate, either an A1 file or an A3 entry from
' the current user's store. It points the retrieval web-service client at the address from
' EnderecoWSNFCe and sends a consReciNFe request built from the environment and receipt. The reply
' is rewrapped and stored whole in MsgRetorno, and its first tpAmb and cStat are copied into
' strAmbiente and Cstat. Every False return sets MsgErro first, and properties not reached keep
' their earlier values.
Imports System.Xml
Imports System.Security.Cryptography.X509Certificates
Imports System.Net.Security
Imports System.IO
Imports System.Text
Imports System.Web.Services

<System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None)> _
Public Class WS_NFCeConsulta_Lote4G
    Implements INFCeConsultaLote4G

    Private mvarCstat As String
    Private mvarMsgRetorno As String
    Private mvarAmbiente As String
    ''' <summary>
    ''' Written only on failure, so after a True return it can still hold the message from an
    ''' earlier failed call.
    ''' </summary>
    Private mvarMsgErro As String

    Public Property MsgErro() As String Implements INFCeConsultaLote4G.MsgErro
        Get
            Return mvarMsgErro
        End Get
        Set(ByVal value As String)
            mvarMsgErro = value
        End Set
    End Property

    Public Property strAmbiente() As String Implements INFCeConsultaLote4G.strAmbiente
        Get
            Return mvarAmbiente
        End Get
        Set(ByVal value As String)
            mvarAmbiente = value
        End Set
    End Property

    Public Property MsgRetorno() As String Implements INFCeConsultaLote4G.MsgRetorno
        Get
            Return mvarMsgRetorno
        End Get
        Set(ByVal value As String)
            mvarMsgRetorno = value
        End Set
    End Property

    Public Property Cstat() As String Implements INFCeConsultaLote4G.Cstat
        Get
            Return mvarCstat
        End Get
        Set(ByVal value As String)
            mvarCstat = value
        End Set
    End Property

    ''' <summary>
    ''' Returns True once the service answered and both tpAmb and cStat were found; the service's
    ''' own verdict is in Cstat, so True alone does not say the batch was accepted.
    ''' </summary>
    Public Function Consulta(UF As MyEnum.C_UF, NRecibo As String, Ambiente As MyEnum.TP_Ambiente, TpCertificado As TipoCertificado, ArquivoCertificado_A1 As String,
                             SenhaCertificado_A1 As String, NomeCertificado_A3 As String, Contigencia As Boolean) As Boolean Implements INFCeConsultaLote4G.Consulta

        ' GetTipoProtocolo and the client construction sit before the Try, so an exception from
        ' them reaches the caller instead of MsgErro.
        GetTipoProtocolo(UF)
        Dim objNFe As New NFeRetRecepcao4.NFeRetAutorizacao4

        Dim Retorno As String

        Dim objDoc As Xml.XmlDocument
        Try
            ' A receipt of any length other than 15 characters raises an error that the Catch
            ' turns into MsgErro and a False return; a Nothing NRecibo throws on Length and ends
            ' the same way.
            If NRecibo.Length <> 15 Then Err.Raise("001", "Lote", "Número do Lote é Inválido")
            ' Stays an empty certificate when TpCertificado is neither A1 nor A3, and in that case
            ' it is still attached to the request.
            Dim objCertificado As New X509Certificate2

            If TpCertificado = TipoCertificado.A1 Then
                If Not File.Exists(ArquivoCertificado_A1) Then
                    MsgErro = "Arquivo de Certificado não Encontrado (" & ArquivoCertificado_A1 & ")"
                    Return False
                End If

                ' A1: the certificate and its key are loaded from the file with the given
                ' password; a wrong password throws into the Catch.
                objCertificado = New X509Certificate2(ArquivoCertificado_A1, SenhaCertificado_A1)
            Else
                If TpCertificado = TipoCertificado.A3 Then
                    objCertificado = New X509Certificate2()
                    ' A3: the current user's personal store is filtered to certificates valid at
                    ' this moment and then to those allowing digital signatures; validOnly False
                    ' means chains are not checked.
                    Dim x509Store As X509Store = New X509Store("MY", StoreLocation.CurrentUser)
                    x509Store.Open(OpenFlags.OpenExistingOnly)

                    ' Opção 1. Carrega certificado válido publicado pelo Windows
                    Dim collection As X509Certificate2Collection = x509Store.Certificates
                    collection = collection.Find(X509FindType.FindByTimeValid, DateTime.Now, False)
                    Dim CertificadosAssinatura As X509Certificate2Collection = collection.Find(X509FindType.FindByKeyUsage, X509KeyUsageFlags.DigitalSignature, False)

                    If NomeCertificado_A3 = "" Then
                        ' With no name given, a single-selection dialog lists the signing
                        ' certificates; closing it without choosing gives an empty collection.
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
                        ' A given name must equal a certificate's whole subject distinguished
                        ' name, and the first match is used.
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

            ' The endpoint depends on service, environment, UF and the contingency flag, and is
            ' looked up only after a certificate was found.
            objNFe.Url = EnderecoWSNFCe.GetEnderecoWsNFCe(MyEnum.TpServico.TpNFeRetAutorizacao, Ambiente, UF, Contigencia)
            objDoc = New XmlDocument()
            ' The request is plain string concatenation; Ambiente is an enum, so its numeric value
            ' is written into tpAmb.
            objDoc.LoadXml("<?xml version=" & Chr(34) & "1.0" & Chr(34) & " encoding=" & Chr(34) & "UTF-8" & Chr(34) & " ?>" &
                                    "<consReciNFe xmlns=" & Chr(34) & "http://www.portalfiscal.inf.br/nfe" & Chr(34) & " versao=" & Chr(34) & "4.00" & Chr(34) & ">" &
                                    "<tpAmb>" & Ambiente & "</tpAmb>" &
                                    "<nRec>" & NRecibo & "</nRec>" &
                                    "</consReciNFe>")

            objNFe.ClientCertificates.Add(objCertificado)
            ' Only the inner markup of the returned node is kept. Each NF-e default-namespace
            ' declaration is removed from it, and it is wrapped in a retConsReciNFe root that
            ' declares that namespace once, with versao 4.00.
            Retorno = objNFe.nfeRetAutorizacaoLote(objDoc).InnerXml
            Retorno = Retorno.Replace(" xmlns=" & Chr(34) & "http://www.portalfiscal.inf.br/nfe" & Chr(34), "")
            Retorno = "<retConsReciNFe versao=" & Chr(34) & "4.00" & Chr(34) & " xmlns=" & Chr(34) & "http://www.portalfiscal.inf.br/nfe" & Chr(34) & ">" & Retorno
            Retorno = Retorno & "</retConsReciNFe>"
            ' Set before parsing, so the raw reply is kept even if the lookups below fail.
            MsgRetorno = Retorno
            objDoc = Nothing
            Dim NodeList As Xml.XmlNodeList

            Dim xDoc As New XmlDocument
            ' With no resolver, DTDs or external entities in the reply are not fetched.
            xDoc.XmlResolver = Nothing
            xDoc.LoadXml(Retorno)
            ' The first tpAmb in document order is taken; with none, NodeList(0) is Nothing and
            ' InnerText throws into the Catch, as it does for cStat below.
            NodeList = xDoc.GetElementsByTagName("tpAmb")
            strAmbiente = NodeList(0).InnerText

            NodeList = xDoc.GetElementsByTagName("cStat")
            Cstat = NodeList(0).InnerText

            Return True
        Catch ex As Exception
            MsgErro = ex.Message
            Return False
        End Try
    End Function


End Class
