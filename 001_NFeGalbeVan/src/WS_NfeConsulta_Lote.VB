Imports System.Runtime.InteropServices
Imports System.Xml

<ClassInterface(ClassInterfaceType.None)> _
Public Class WS_NfeConsulta_Lote
    Implements INfeConsultaLote

    Private mvarCstat As String
    Private mvarMsgRetorno As String
    Private mvarAmbiente As String
    Private mvarMsgErro As String

    <System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining Or System.Runtime.CompilerServices.MethodImplOptions.NoOptimization)> _
    Public Function Consulta(ByVal UF As MyEnum.C_UF, _
                             ByVal NRecibo As String, _
                             ByVal Ambiente As MyEnum.TP_Ambiente, _
                             ByVal TpCertificado As TipoCertificado, _
                             ByVal ArquivoCertificado_A1 As String, _
                             ByVal SenhaCertificado_A1 As String, _
                             ByVal NomeCertificado_A3 As String, _
                             ByVal Contigencia As Boolean) As Boolean Implements INfeConsultaLote.Consulta

        Dim mNfeconsultaLote As New NFeRetRecepcao1G.NfeRetRecepcao

        Try
            If NRecibo.Length <> 15 Then
                Err.Raise("001", "Lote", "Número do Lote é Inválido")
            End If

            Dim Certificado As New Security.Cryptography.X509Certificates.X509Certificate2

            If TpCertificado = TipoCertificado.A1 Then
                If Not System.IO.File.Exists(ArquivoCertificado_A1) Then
                    Me.MsgErro = "Arquivo de Certificado não Encontrado" & " (" & _
                                  ArquivoCertificado_A1 & ")"
                    Return False
                Else

                    Certificado = New Security.Cryptography.X509Certificates.X509Certificate2(ArquivoCertificado_A1, _
                                                                                           SenhaCertificado_A1)
                End If
                'A lista com chaves contém uma posição para cada certificado com chave privada que atende
                'os critérios de seleção.Se não houver nenhum certificado disponível que atenda
                'todos os critérios, a coleção estará vazia.

                'Mais informações em:
                'http://msdn.microsoft.com/en-us/library/system.security.cryptography.x509certificates.x509certificate2collection.find(v=vs.110).aspx

            ElseIf TpCertificado = TipoCertificado.A3 Then

                Certificado = New Security.Cryptography.X509Certificates.X509Certificate2

                Dim store As New Security.Cryptography.X509Certificates.X509Store("MY", Security.Cryptography.X509Certificates.StoreLocation.CurrentUser)

                store.Open(Security.Cryptography.X509Certificates.OpenFlags.OpenExistingOnly)

                Dim _findDate = store.Certificates
                _findDate = _findDate.Find(Security.Cryptography.X509Certificates.X509FindType.FindByTimeValid, Date.Now, False)
                Dim collection = _findDate.Find(Security.Cryptography.X509Certificates.X509FindType.FindByKeyUsage, Security.Cryptography.X509Certificates.X509KeyUsageFlags.DigitalSignature, False)

                If NomeCertificado_A3 = "" Then

                    Dim scollection = Security.Cryptography.X509Certificates.X509Certificate2UI.SelectFromCollection(collection,
                                    "Certificado(s) Digital(is) disponível(is)", "Selecione o Certificado Digital para uso no Sistema" & vbNewLine &
                    "                                                                                Exemplo Sistemas (00) 0000-0000",
                    Security.Cryptography.X509Certificates.X509SelectionFlag.SingleSelection)

                    If scollection.Count = 0 Then
                        Certificado.Reset()
                        MsgErro = "Nenhum Certificado foi escolhido"
                        Return False
                    End If

                    Certificado = scollection(0)
                Else
                    Dim Findcollection = collection.Find(Security.Cryptography.X509Certificates.X509FindType.FindBySubjectDistinguishedName,
                                                                        NomeCertificado_A3, False)


                    If Findcollection.Count = 0 Then
                        MsgErro = "O Certificado informado: " & vbNewLine & _
                                   "**//" & vbNewLine & _
                                  NomeCertificado_A3 & vbNewLine & _
                                   "**//" & vbNewLine & _
                                   "É Inválido"
                        Certificado.Reset()
                        Return False
                    End If

                    Certificado = Findcollection(0)
                    store.Close()
                End If
            End If

            If UF = MyEnum.C_UF.BA Then
                If Ambiente = MyEnum.TP_Ambiente.Homologacao Then mNfeconsultaLote.Url = "https://hnfe.sefaz.ba.gov.br/webservices/nfe/NfeRetRecepcao.asmx"
                If Ambiente = MyEnum.TP_Ambiente.Producao Then mNfeconsultaLote.Url = "https://nfe.sefaz.ba.gov.br/webservices/nfe/NfeRetRecepcao.asmx"
            ElseIf UF = MyEnum.C_UF.ES Then
                'SEFAZ VIRTUAL RS- ES URL’s nFe
                'Versão 1.00 a partir de 05/10/2010
                If Ambiente = MyEnum.TP_Ambiente.Homologacao Then mNfeconsultaLote.Url = "https://homologacao.nfe.sefazvirtual.rs.gov.br/ws/nferetrecepcao/NfeRetRecepcao.asmx"
                If Ambiente = MyEnum.TP_Ambiente.Producao Then mNfeconsultaLote.Url = "https://nfe.sefazvirtual.rs.gov.br/ws/nferetrecepcao/NfeRetRecepcao.asmx"
            ElseIf UF = MyEnum.C_UF.MG Then
                If Ambiente = MyEnum.TP_Ambiente.Homologacao Then mNfeconsultaLote.Url = "https://hnfe.fazenda.mg.gov.br/nfe/services/NfeRetRecepcao"
                If Ambiente = MyEnum.TP_Ambiente.Producao Then mNfeconsultaLote.Url = "https://nfe.fazenda.mg.gov.br/nfe/services/NfeRetRecepcao"
            ElseIf UF = MyEnum.C_UF.MS Then
                If Ambiente = MyEnum.TP_Ambiente.Homologacao Then mNfeconsultaLote.Url = "https://homologacao.nfe.ms.gov.br/homologacao/services/NfeRetRecepcao"
                If Ambiente = MyEnum.TP_Ambiente.Producao Then mNfeconsultaLote.Url = "https://producao.nfe.ms.gov.br/producao/services/NfeRetRecepcao"
            ElseIf UF = MyEnum.C_UF.MT Then
                System.Net.ServicePointManager.SecurityProtocol = Net.SecurityProtocolType.Tls Or Net.SecurityProtocolType.Tls11 Or Net.SecurityProtocolType.Tls12
                If Ambiente = MyEnum.TP_Ambiente.Homologacao Then mNfeconsultaLote.Url = "https://homologacao.sefaz.mt.gov.br/nfews/NfeRetRecepcao"
                If Ambiente = MyEnum.TP_Ambiente.Producao Then mNfeconsultaLote.Url = "https://nfe.sefaz.mt.gov.br/nfews/NfeRetRecepcao"
            ElseIf UF = MyEnum.C_UF.PR Then
                If Ambiente = MyEnum.TP_Ambiente.Homologacao Then mNfeconsultaLote.Url = "https://homologacao.nfe.fazenda.pr.gov.br/NFENWebServices/services/nfeRetRecepcao"
                If Ambiente = MyEnum.TP_Ambiente.Producao Then mNfeconsultaLote.Url = "https://nfe.fazenda.pr.gov.br/NFENWebServices/services/nfeRetRecepcao"
            ElseIf UF = MyEnum.C_UF.SP Then
                If Ambiente = MyEnum.TP_Ambiente.Homologacao Then mNfeconsultaLote.Url = "https://homologacao.nfe.fazenda.sp.gov.br/nfeweb/services/nferetrecepcao.asmx"
                If Ambiente = MyEnum.TP_Ambiente.Producao Then mNfeconsultaLote.Url = "https://nfe.fazenda.sp.gov.br/nfeweb/services/nferetrecepcao.asmx"
            ElseIf UF = MyEnum.C_UF.RS Then
                If Ambiente = MyEnum.TP_Ambiente.Homologacao Then mNfeconsultaLote.Url = "https://homologacao.nfe.sefaz.rs.gov.br/ws/nferetrecepcao/NfeRetRecepcao.asmx"
                If Ambiente = MyEnum.TP_Ambiente.Producao Then mNfeconsultaLote.Url = "https://nfe.sefaz.rs.gov.br/ws/nferetrecepcao/NfeRetRecepcao.asmx"
            ElseIf UF = MyEnum.C_UF.RN_SVRS Then
                If Ambiente = MyEnum.TP_Ambiente.Homologacao Then mNfeconsultaLote.Url = "https://hom.nfe.fazenda.gov.br/NFeRetRecepcao/NFeRetRecepcao.asmx"
                If Ambiente = MyEnum.TP_Ambiente.Producao Then mNfeconsultaLote.Url = "https://www.sefazvirtual.fazenda.gov.br/NFeRetRecepcao/NFeRetRecepcao.asmx"
            ElseIf UF = MyEnum.C_UF.PB_SVRS Then
                If Ambiente = MyEnum.TP_Ambiente.Homologacao Then mNfeconsultaLote.Url = "https://homologacao.nfe.sefazvirtual.rs.gov.br/ws/nferetrecepcao/NfeRetRecepcao.asmx"
                If Ambiente = MyEnum.TP_Ambiente.Producao Then mNfeconsultaLote.Url = "https://nfe.sefazvirtual.rs.gov.br/ws/nferetrecepcao/NfeRetRecepcao.asmx"
            ElseIf UF = MyEnum.C_UF.RJ_SVRS Then
                If Ambiente = MyEnum.TP_Ambiente.Homologacao Then mNfeconsultaLote.Url = "https://homologacao.nfe.sefazvirtual.rs.gov.br/ws/nferetrecepcao/NfeRetRecepcao.asmx"
                If Ambiente = MyEnum.TP_Ambiente.Producao Then mNfeconsultaLote.Url = "https://nfe.sefazvirtual.rs.gov.br/ws/nferetrecepcao/NfeRetRecepcao.asmx"
            ElseIf UF = MyEnum.C_UF.SC_SVRS Then
                If Ambiente = MyEnum.TP_Ambiente.Homologacao Then mNfeconsultaLote.Url = "https://homologacao.nfe.sefazvirtual.rs.gov.br/ws/nferetrecepcao/NfeRetRecepcao.asmx"
                If Ambiente = MyEnum.TP_Ambiente.Producao Then mNfeconsultaLote.Url = "https://nfe.sefazvirtual.rs.gov.br/ws/nferetrecepcao/NfeRetRecepcao.asmx"
            ElseIf UF = MyEnum.C_UF.CE Then
                If Ambiente = MyEnum.TP_Ambiente.Homologacao Then mNfeconsultaLote.Url = "https://nfeh.sefaz.ce.gov.br/nfe/services/NfeRetRecepcao"
                If Ambiente = MyEnum.TP_Ambiente.Producao Then mNfeconsultaLote.Url = "https://nfe.sefaz.ce.gov.br/nfe/services/NfeRetRecepcao"
            ElseIf UF = MyEnum.C_UF.PE Then
                If Ambiente = MyEnum.TP_Ambiente.Homologacao Then mNfeconsultaLote.Url = "https://nfehomolog.sefaz.pe.gov.br/nfe-service/services/NfeRetRecepcao"
                If Ambiente = MyEnum.TP_Ambiente.Producao Then mNfeconsultaLote.Url = "https://nfe.sefaz.pe.gov.br/nfe-service/services/NfeRetRecepcao"
            End If

            'SCAN - Sistema de Contingência do Ambiente Nacional

            If Ambiente = MyEnum.TP_Ambiente.Homologacao And Contigencia Then
                mNfeconsultaLote.Url = "https://hom.nfe.fazenda.gov.br/SCAN/NfeRetRecepcao/NfeRetRecepcao.asmx"
            End If

            If Ambiente = MyEnum.TP_Ambiente.Producao And Contigencia Then
                mNfeconsultaLote.Url = "https://www.scan.fazenda.gov.br/NfeRetRecepcao/NfeRetRecepcao.asmx"
            End If

            Dim CabMsg As String = "<?xml version=""1.0"" encoding=""UTF-8"" ?>" & _
                "<cabecMsg xmlns=""http://www.portalfiscal.inf.br/nfe"" " & _
                "versao=""1.02"">" & _
                "<versaoDados>1.10</versaoDados></cabecMsg>"

            Dim Texto As String = "<?xml version=""1.0"" encoding=""UTF-8"" ?>" & _
                        "<consReciNFe xmlns=""http://www.portalfiscal.inf.br/nfe"" versao=""1.10"">" & _
                        "<tpAmb>" & Ambiente & "</tpAmb><nRec>" & NRecibo & "</nRec></consReciNFe>"


            Dim xmlRetorno As New Xml.XmlDocument
            Dim MRetorno As String

            mNfeconsultaLote.ClientCertificates.Add(Certificado)
            MRetorno = mNfeconsultaLote.nfeRetRecepcao(CabMsg, Texto)

            MsgRetorno = MRetorno
            xmlRetorno.LoadXml(MRetorno)
            Dim noNFes As Xml.XmlNodeList

            noNFes = xmlRetorno.GetElementsByTagName("tpAmb")
            strAmbiente = noNFes(0).InnerText

            noNFes = xmlRetorno.GetElementsByTagName("cStat")
            Cstat = noNFes(0).InnerText

            Return True

        Catch ex As Exception
            Me.MsgErro = ex.Message
            Return False
        End Try
    End Function


    Public Property MsgErro() As String Implements INfeConsultaLote.MsgErro
        Get
            Return mvarMsgErro
        End Get
        Set(ByVal value As String)
            mvarMsgErro = value
        End Set
    End Property


    Public Property strAmbiente() As String Implements INfeConsultaLote.strAmbiente
        Get
            Return mvarAmbiente
        End Get
        Set(ByVal value As String)
            mvarAmbiente = value
        End Set
    End Property

    Public Property MsgRetorno() As String Implements INfeConsultaLote.MsgRetorno
        Get
            Return mvarMsgRetorno
        End Get
        Set(ByVal value As String)
            mvarMsgRetorno = value
        End Set
    End Property

    Public Property Cstat() As String Implements INfeConsultaLote.Cstat
        Get
            Return mvarCstat
        End Get
        Set(ByVal value As String)
            mvarCstat = value
        End Set
    End Property

End Class
