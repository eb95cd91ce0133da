' Asks a state tax authority's NF-e service-status web service whether it is available, and keeps
' the answer in properties for the caller. StatusServico loads a certificate either from an A1
' file with a password or from the current user's personal store (A3). It can warn about the
' certificate's expiry, then picks the endpoint from the UF and environment pair, which
' contingency overrides. It sends header and body XML with the certificate attached, then copies
' xMotivo, tpAmb and cStat from the reply into MsgRetorno, strAmbiente and Cstat. A False return
' puts the reason in MsgErro.
Option Strict Off
Option Explicit On
Imports System
Imports System.Xml
Imports System.Security.Cryptography.X509Certificates
''' <summary>
''' With ClassInterfaceType.None, COM clients reach this class only through the INfeStatus
''' interface, so any new public member must also be added there to be visible to them.
''' </summary>
<System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None)> Public Class WS_NfeStatus
	Implements INfeStatus
	''' <summary>
	''' Backing fields for the INfeStatus properties. StatusServico fills them through the
	''' properties and nothing clears them, so after a False return they still hold values from an
	''' earlier call.
	''' </summary>
	Dim mvarCstat As String
    Dim mvarMsgRetorno As String
    Dim mvarAmbiente As String
    Dim mvarMsgErro As String

    ''' <summary>
    ''' Holds the certificate's expiration as the culture-formatted text from
    ''' GetExpirationDateString, not as a Date.
    ''' </summary>
    Dim mvarVencimento_Certificado As String
	Public Property Vencimento_Certificado() As String Implements INfeStatus.Vencimento_Certificado
		Get
			Vencimento_Certificado = mvarVencimento_Certificado
		End Get
		Set(ByVal value As String)
			mvarVencimento_Certificado = value
		End Set
	End Property
	
	Public Property MsgErro() As String Implements INfeStatus.MsgErro
		Get
			MsgErro = mvarMsgErro
		End Get
		Set(ByVal value As String)
			mvarMsgErro = value
		End Set
	End Property
	
	Public Property strAmbiente() As String Implements INfeStatus.strAmbiente
		Get
			strAmbiente = mvarAmbiente
		End Get
		Set(ByVal value As String)
			mvarAmbiente = value
		End Set
	End Property
	
	Public Property MsgRetorno() As String Implements INfeStatus.MsgRetorno
		Get
			MsgRetorno = mvarMsgRetorno
		End Get
		Set(ByVal value As String)
			mvarMsgRetorno = value
		End Set
	End Property
	
	Public Property Cstat() As String Implements INfeStatus.Cstat
		Get
			Cstat = mvarCstat
		End Get
		Set(ByVal value As String)
			mvarCstat = value
		End Set
	End Property
	
    ''' <summary>
    ''' Returns True once a reply has been received and parsed, and False with MsgErro set on any
    ''' failure. The result lands in the properties rather than the return value. TpCertificado
    ''' chooses how Certificado is obtained: A1 uses ArquivoCertificado_A1 and SenhaCertificado_A1,
    ''' and A3 uses NomeCertificado_A3.
    ''' </summary>
    Function StatusServico(ByVal UF As MyEnum.C_UF, ByVal Ambiente As MyEnum.TP_Ambiente, ByVal TpCertificado As TipoCertificado, ByVal ArquivoCertificado_A1 As String, ByVal SenhaCertificado_A1 As String, ByVal NomeCertificado_A3 As String, ByVal Contigencia As Boolean, ByVal AlertaCertificado As Boolean) As Boolean Implements INfeStatus.StatusServico

        Dim Cabecalho As String
        Dim Dados As String
        Dim Retorno As String
        Dim wsStatusServico As NfeStatusServico

        Cabecalho = ""
        Dados = ""
        Retorno = ""
        wsStatusServico = New NfeStatusServico

        ' Every exception is caught below, including a bad password, a SOAP fault, malformed XML
        ' or a missing reply tag. The message goes to MsgErro and the function returns False
        ' instead of throwing.
        Try
            Dim Certificado As New Security.Cryptography.X509Certificates.X509Certificate2

            If TpCertificado = TipoCertificado.A1 Then
                ' Checking for the file first gives the caller a readable message naming the path,
                ' instead of a constructor exception.
                If Not System.IO.File.Exists(ArquivoCertificado_A1) Then
                    MsgErro = "Arquivo de Certificado não Encontrado (" & ArquivoCertificado_A1 & ")"
                    Return False
                End If

                ' Loads the PFX/PKCS#12 file with its password, so a wrong password throws and
                ' ends up in the Catch.
                Certificado = New X509Certificate2(ArquivoCertificado_A1, SenhaCertificado_A1)

            ElseIf TpCertificado = TipoCertificado.A3 Then
                Certificado = New X509Certificate2

                ' A3 certificates come from the current user's "MY" (personal) store.
                ' OpenExistingOnly avoids creating the store if it does not exist.
                Dim store As New X509Store("MY", StoreLocation.CurrentUser)
                store.Open(OpenFlags.OpenExistingOnly)

                Dim collection As X509Certificate2Collection = store.Certificates

                ' Keeps only certificates valid right now, then only those allowing digital
                ' signature. Passing False for validOnly means the chain is not verified by these
                ' Find calls.
                collection = collection.Find(X509FindType.FindByTimeValid, Date.Now, False)

                Dim CertsAssinatura As X509Certificate2Collection = collection.Find(X509FindType.FindByKeyUsage, X509KeyUsageFlags.DigitalSignature, False)

                ' With no name given, the user picks interactively from the filtered set.
                ' Cancelling the dialog returns an empty collection, which is reported as no
                ' choice.
                If NomeCertificado_A3 = "" Then
                    Dim scollection As X509Certificate2Collection = X509Certificate2UI.SelectFromCollection(CertsAssinatura, "Certificado(s) Digital(is) disponível(is)", _
                    "Selecione o Certificado Digital para uso no Mycommerce" & vbCrLf & _
                    "                                                                                Exemplo Sistemas (00) 5555-0100", X509SelectionFlag.SingleSelection)

                    If scollection.Count = 0 Then
                        Certificado.Reset()
                        MsgErro = "Nenhum Certificado foi escolhido"
                        Return False
                    End If

                    Certificado = scollection(0)
                Else

                    ' The name must match the subject distinguished name. When several
                    ' certificates match, the first one is used.
                    Dim CertsPorNome As X509Certificate2Collection = CertsAssinatura.Find(X509FindType.FindBySubjectDistinguishedName, NomeCertificado_A3, False)

                    If CertsPorNome.Count = 0 Then
                        MsgErro = "O Certificado informado: " & vbCrLf & "**//" & vbCrLf & NomeCertificado_A3 & vbCrLf & "**//" & vbCrLf & "É Inválido"
                        Certificado.Reset()
                        Return False
                    End If

                    Certificado = CertsPorNome(0)
                    store.Close()
                End If
            End If

            ' With AlertaCertificado set, the expiration string is implicitly converted to Date
            ' (Option Strict Off) and compared with now. An expired certificate returns False, and
            ' one expiring within 15 days raises a modal warning but continues. Example:
            ' expiration 10 days ahead gives DateDiff 10 ≤ 15, so the box says "Restam 10 Dia(s)".
            If AlertaCertificado Then
                'Validando o Certificado

                If DateTime.Compare(Certificado.GetExpirationDateString, Now) < 0 Then
                    MsgErro = "O seu Certificado Expirou em " & Certificado.GetExpirationDateString
                    Return False
                End If

                Dim iPosic As Integer, strIssuer As String
                ' Takes the issuer text up to its first comma and drops its first three
                ' characters. For example, "CN=Some CA, O=Org" becomes "CN=Some CA" and then "Some
                ' CA". If the issuer has no comma, InStr returns 0 and Mid with length -1 throws,
                ' which the Catch turns into False.
                iPosic = InStr(Certificado.Issuer, ",", CompareMethod.Text)
                strIssuer = Mid(Certificado.Issuer, 1, iPosic - 1)
                strIssuer = Mid(strIssuer, 4, Len(strIssuer))

                If DateDiff(DateInterval.Day, Date.Now, (CDate(Certificado.GetExpirationDateString))) <= 15 Then
                    MsgBox("Atenção a Validade do seu Certificado Digital irá Expirar em " & vbCrLf & Certificado.GetExpirationDateString & " > Restam " & DateDiff(DateInterval.Day, Date.Now, (CDate(Certificado.GetExpirationDateString))) & " Dia(s)" & vbCrLf & vbCrLf & "Impossibilitando-o de Realizar as Operações com a NF-e" & vbCrLf & vbCrLf & "Entrar em Contato com a Certificadora:" & vbCrLf & strIssuer & vbCrLf & "e Solicitar a Renovação", vbExclamation, "Atenção")
                End If
            End If

            ' Only reached after the certificate is loaded and has passed any alert checks.
            Vencimento_Certificado = Certificado.GetExpirationDateString

            ' Each UF has one endpoint per environment. ES, PB_SVRS, RJ_SVRS and SC_SVRS share the
            ' same virtual-RS endpoints, while RN_SVRS uses a separate pair. For a UF not listed
            ' here, Url keeps whatever value NfeStatusServico had when constructed.
            If UF = MyEnum.C_UF.BA Then
                If Ambiente = MyEnum.TP_Ambiente.Homologacao Then
                    wsStatusServico.Url = ("https://hnfe.sefaz.ba.gov.br/webservices/nfe/NfeStatusServico.asmx")
                End If
                If Ambiente = MyEnum.TP_Ambiente.Producao Then
                    wsStatusServico.Url = ("https://nfe.sefaz.ba.gov.br/webservices/nfe/NfeStatusServico.asmx")
                End If

            ElseIf UF = MyEnum.C_UF.ES Then
                If Ambiente = MyEnum.TP_Ambiente.Homologacao Then
                    wsStatusServico.Url = ("https://homologacao.nfe.sefazvirtual.rs.gov.br/ws/nfestatusservico/NfeStatusServico.asmx")
                End If
                If Ambiente = MyEnum.TP_Ambiente.Producao Then
                    wsStatusServico.Url = ("https://nfe.sefazvirtual.rs.gov.br/ws/nfestatusservico/NfeStatusServico.asmx")
                End If

            ElseIf UF = MyEnum.C_UF.MG Then
                If Ambiente = MyEnum.TP_Ambiente.Homologacao Then
                    wsStatusServico.Url = ("https://hnfe.fazenda.mg.gov.br/nfe/services/NfeStatusServico")
                End If
                If Ambiente = MyEnum.TP_Ambiente.Producao Then
                    wsStatusServico.Url = ("https://nfe.fazenda.mg.gov.br/nfe/services/NfeStatusServico")
                End If

            ElseIf UF = MyEnum.C_UF.MS Then
                If Ambiente = MyEnum.TP_Ambiente.Homologacao Then
                    wsStatusServico.Url = ("https://homologacao.nfe.ms.gov.br/homologacao/services/NfeStatusServico")
                End If
                If Ambiente = MyEnum.TP_Ambiente.Producao Then
                    wsStatusServico.Url = ("https://producao.nfe.ms.gov.br/producao/services/NfeStatusServico")
                End If

            ElseIf UF = MyEnum.C_UF.MT Then
                ' Sets the allowed TLS versions on ServicePointManager, which is process-wide. It
                ' stays in effect for every later connection in the process, not just this MT
                ' request.
                Net.ServicePointManager.SecurityProtocol = Net.SecurityProtocolType.Tls12 Or Net.SecurityProtocolType.Tls11 Or Net.SecurityProtocolType.Tls

                If Ambiente = MyEnum.TP_Ambiente.Homologacao Then
                    wsStatusServico.Url = ("https://homologacao.sefaz.mt.gov.br/nfews/NfeStatusServico")
                End If
                If Ambiente = MyEnum.TP_Ambiente.Producao Then
                    wsStatusServico.Url = ("https://nfe.sefaz.mt.gov.br/nfews/NfeStatusServico")
                End If

            ElseIf UF = MyEnum.C_UF.PR Then
                If Ambiente = MyEnum.TP_Ambiente.Homologacao Then
                    wsStatusServico.Url = ("https://homologacao.nfe.fazenda.pr.gov.br/NFENWebServices/services/nfeStatusServicoNF")
                End If
                If Ambiente = MyEnum.TP_Ambiente.Producao Then
                    wsStatusServico.Url = ("https://nfe.fazenda.pr.gov.br/NFENWebServices/services/nfeStatusServicoNF")
                End If

            ElseIf UF = MyEnum.C_UF.SP Then
                If Ambiente = MyEnum.TP_Ambiente.Homologacao Then
                    wsStatusServico.Url = ("https://homologacao.nfe.fazenda.sp.gov.br/nfeweb/services/nfestatusservico.asmx")
                End If
                If Ambiente = MyEnum.TP_Ambiente.Producao Then
                    wsStatusServico.Url = ("https://nfe.fazenda.sp.gov.br/nfeweb/services/nfestatusservico.asmx")
                End If

            ElseIf UF = MyEnum.C_UF.RS Then
                If Ambiente = MyEnum.TP_Ambiente.Homologacao Then
                    wsStatusServico.Url = ("https://homologacao.nfe.sefaz.rs.gov.br/ws/nfestatusservico/NfeStatusServico.asmx")
                End If
                If Ambiente = MyEnum.TP_Ambiente.Producao Then
                    wsStatusServico.Url = ("https://nfe.sefaz.rs.gov.br/ws/nfestatusservico/NfeStatusServico.asmx")
                End If

            ElseIf UF = MyEnum.C_UF.RN_SVRS Then
                If Ambiente = MyEnum.TP_Ambiente.Homologacao Then
                    wsStatusServico.Url = ("https://hom.nfe.fazenda.gov.br/NFeStatusServico/NFeStatusServico.asmx")
                End If
                If Ambiente = MyEnum.TP_Ambiente.Producao Then
                    wsStatusServico.Url = ("https://www.sefazvirtual.fazenda.gov.br/NFeStatusServico/NFeStatusServico.asmx")
                End If

            ElseIf UF = MyEnum.C_UF.PB_SVRS Then
                If Ambiente = MyEnum.TP_Ambiente.Homologacao Then
                    wsStatusServico.Url = ("https://homologacao.nfe.sefazvirtual.rs.gov.br/ws/nfestatusservico/NfeStatusServico.asmx")
                End If
                If Ambiente = MyEnum.TP_Ambiente.Producao Then
                    wsStatusServico.Url = ("https://nfe.sefazvirtual.rs.gov.br/ws/nfestatusservico/NfeStatusServico.asmx")
                End If

            ElseIf UF = MyEnum.C_UF.RJ_SVRS Then
                If Ambiente = MyEnum.TP_Ambiente.Homologacao Then
                    wsStatusServico.Url = ("https://homologacao.nfe.sefazvirtual.rs.gov.br/ws/nfestatusservico/NfeStatusServico.asmx")
                End If
                If Ambiente = MyEnum.TP_Ambiente.Producao Then
                    wsStatusServico.Url = ("https://nfe.sefazvirtual.rs.gov.br/ws/nfestatusservico/NfeStatusServico.asmx")
                End If

            ElseIf UF = MyEnum.C_UF.SC_SVRS Then
                If Ambiente = MyEnum.TP_Ambiente.Homologacao Then
                    wsStatusServico.Url = ("https://homologacao.nfe.sefazvirtual.rs.gov.br/ws/nfestatusservico/NfeStatusServico.asmx")
                End If
                If Ambiente = MyEnum.TP_Ambiente.Producao Then
                    wsStatusServico.Url = ("https://nfe.sefazvirtual.rs.gov.br/ws/nfestatusservico/NfeStatusServico.asmx")
                End If

            ElseIf UF = MyEnum.C_UF.CE Then
                If Ambiente = MyEnum.TP_Ambiente.Homologacao Then
                    wsStatusServico.Url = ("https://nfeh.sefaz.ce.gov.br/nfe/services/NfeStatusServico")
                End If
                If Ambiente = MyEnum.TP_Ambiente.Producao Then
                    wsStatusServico.Url = ("https://nfe.sefaz.ce.gov.br/nfe/services/NfeStatusServico")
                End If

            ElseIf UF = MyEnum.C_UF.PE Then
                If Ambiente = MyEnum.TP_Ambiente.Homologacao Then
                    wsStatusServico.Url = ("https://nfehomolog.sefaz.pe.gov.br/nfe-service/services/NfeStatusServico")
                End If
                If Ambiente = MyEnum.TP_Ambiente.Producao Then
                    wsStatusServico.Url = ("https://nfe.sefaz.pe.gov.br/nfe-service/services/NfeStatusServico")
                End If

            End If

            ' Checked after the UF branch so that contingency replaces whatever UF endpoint was
            ' chosen, for either environment.
            If Ambiente = MyEnum.TP_Ambiente.Homologacao And Contigencia = True Then
                wsStatusServico.Url = ("https://hom.nfe.fazenda.gov.br/SCAN/NfeStatusServico/NfeStatusServico.asmx")
            End If

            If Ambiente = MyEnum.TP_Ambiente.Producao And Contigencia = True Then
                wsStatusServico.Url = ("https://www.scan.fazenda.gov.br/NfeStatusServico/NfeStatusServico.asmx")
            End If

            ' The header declares message version 1.02 and data version 1.07, and the body below
            ' uses versao 1.07. The two version numbers must stay consistent with each other.
            Cabecalho = "<?xml version=""1.0"" encoding=""UTF-8"" ?>" & _
            "<cabecMsg xmlns=""http://www.portalfiscal.inf.br/nfe"" versao=""1.02"">" & _
                "<versaoDados>1.07</versaoDados>" & _
            "</cabecMsg>"

            ' Ambiente and UF are concatenated through their underlying numeric values, so the
            ' enum members must equal the tpAmb and cUF codes the service expects.
            Dados = "<?xml version=""1.0"" encoding=""UTF-8"" ?><consStatServ xmlns=""http://www.portalfiscal.inf.br/nfe"" versao=""1.07"">" & _
                        "<tpAmb>" & Ambiente & "</tpAmb><cUF>" & UF & "</cUF><xServ>STATUS</xServ></consStatServ>"


            ' The certificate is attached to the proxy for TLS client authentication on the call
            ' below.
            wsStatusServico.ClientCertificates.Add(Certificado)
            Retorno = wsStatusServico.nfeStatusServicoNF(Cabecalho, Dados)

            Dim xmlLeitor As New XmlDocument
            Dim objNodeList As XmlNodeList

            ' Each GetElementsByTagName read below takes the first match anywhere in the reply. If
            ' a tag is absent, the list indexer returns Nothing, InnerText throws, and the Catch
            ' reports False.
            xmlLeitor.LoadXml(Retorno)

            objNodeList = xmlLeitor.GetElementsByTagName("xMotivo")
            MsgRetorno = objNodeList(0).InnerText

            objNodeList = xmlLeitor.GetElementsByTagName("tpAmb")
            strAmbiente = objNodeList(0).InnerText

            objNodeList = xmlLeitor.GetElementsByTagName("cStat")
            Cstat = objNodeList(0).InnerText

            ' True only means a reply was parsed. Whether the service is actually operating must
            ' be judged from Cstat and MsgRetorno.
            StatusServico = True

        Catch ex As Exception
            StatusServico = False

            ' Only the exception message is kept, so the exception type and inner exceptions are
            ' not passed on to the caller.
            MsgErro = ex.Message
        End Try

    End Function

End Class
