' Builds, signs, sends and archives an NFC-e cancellation event described by the properties of
' this object. Gerar_XML_Cancelamento writes an evento document to "<chNFe>_Canc.xml", has
' NF_Eletronica sign it and puts that path in XmlGerado. Enviar_XML_Cancelamento wraps the signed
' evento in an envEvento batch and overwrites the same file with it. It then picks a certificate
' and a per-state endpoint, calls the RecepcaoEvento service and copies the batch-level and
' event-level answers into the Lote_* and plain properties. Exportar_XML_Cancelamento reads that
' file and those properties to write a procEventoNFe, so the three calls run in that order on one
' instance, and each reports failure as False with the text in MsgErro.
Option Strict Off
Option Explicit On

Imports System.Security.Cryptography.X509Certificates
Imports System.Security.Cryptography
Imports System.Text
Imports System.Xml
Imports System
Imports System.Xml.Schema
Imports System.IO
''' <summary>
''' With ClassInterfaceType.None, COM clients reach this class only through iNFCeCancelamento, so
''' any member they need must be declared on that interface.
''' </summary>
<System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None)> _
Public Class Ws_NFCeCancelamento
    Implements iNFCeCancelamento

''' <summary>
''' Kept exactly as the caller set it; only the idLote getter pads it.
''' </summary>
Private mvaridLote As String
Private mvarcOrgao As String
''' <summary>
''' Filled from the first cOrgao in the service answer, which is the batch level. mvarcOrgao keeps
''' the request value, and that is the one Exportar writes.
''' </summary>
Private mvarLote_cOrgao As String
Private mvartpAmb As String
Private mvarCNPJ As String
Private mvarchNFe As String
Private mvarnAut As String
Private mvardhEvento As String
Private mvartpEvento As String
Private mvarnSeqEvento As String
Private mvarverEvento As String
Private mvarxCondicaoUso As String
Private mvarxJust As String
''' <summary>
''' Holds the last failure text from any of the three methods; it is never cleared, so read it only
''' after a call returned False.
''' </summary>
Private mvarMsgErro As String
''' <summary>
''' Holds the rewrapped service answer as a retEnvEvento string, not the raw reply.
''' </summary>
Private mvarMsgRetorno As String

Private mvarverAplic As String
Private mvardhRegEvento As String
Private mvarxMotivo As String
Private mvarLote_xMotivo As String


''' <summary>
''' Event-level status, taken from the second cStat in the answer; mvarLote_Cstat below holds the
''' first, batch-level one.
''' </summary>
Private mvarCstat As String
Private mvarLote_Cstat As String


''' <summary>
''' Holds the path of the written file, not its XML text.
''' </summary>
Private mvarXmlGerado As String
Private mvarnProt As String
Private mvarxEvento As String

''' <summary>
''' Stored for the caller only; no method in this class reads it.
''' </summary>
Private mvarExtra As String
Public Property Extra() As String Implements iNFCeCancelamento.Extra

        Get

        Extra = mvarExtra
             
End Get
Set(ByVal Value As String)
mvarExtra = Value
End Set
    End Property

Public Property idLote() As String Implements iNFCeCancelamento.idLote
Get

            ' The raw value goes through CLng and is padded to 14 digits, so "123" reads back as
            ' "00000000000123". A non-numeric value such as "" makes this getter throw.
            idLote = Format(CLng(mvaridLote), "00000000000000")


        End Get
Set(ByVal Value As String)

mvaridLote = Value

End Set
End Property
Public Property cOrgao() As String Implements iNFCeCancelamento.cOrgao
Get

            cOrgao = mvarcOrgao

        End Get
Set(ByVal Value As String)

mvarcOrgao = Value

End Set
End Property
Public Property tpAmb() As String Implements iNFCeCancelamento.tpAmb
Get

            tpAmb = mvartpAmb

        End Get
Set(ByVal Value As String)

mvartpAmb = Value

End Set
End Property
Public Property CNPJ() As String Implements iNFCeCancelamento.CNPJ
Get

            CNPJ = mvarCNPJ

        End Get
Set(ByVal Value As String)

mvarCNPJ = Value

End Set
End Property
Public Property chNFe() As String Implements iNFCeCancelamento.chNFe
Get

            chNFe = mvarchNFe

        End Get
Set(ByVal Value As String)

mvarchNFe = Value

End Set
End Property
Public Property dhEvento() As String Implements iNFCeCancelamento.dhEvento
Get

            dhEvento = mvardhEvento

        End Get
Set(ByVal Value As String)

mvardhEvento = Value

End Set
End Property
Public Property tpEvento() As String Implements iNFCeCancelamento.tpEvento
Get

            tpEvento = mvartpEvento

        End Get
Set(ByVal Value As String)

mvartpEvento = Value

End Set
End Property
Public Property nSeqEvento() As String Implements iNFCeCancelamento.nSeqEvento
Get

            ' Padded to two digits, so "1" reads as "01". This padded form goes into the Id
            ' attribute, while the nSeqEvento element converts it back with CInt.
            nSeqEvento = Format(CLng(mvarnSeqEvento), "00")

        End Get
Set(ByVal Value As String)

mvarnSeqEvento = Value

End Set
End Property
Public Property verEvento() As String Implements iNFCeCancelamento.verEvento
Get

            verEvento = mvarverEvento

        End Get
Set(ByVal Value As String)

mvarverEvento = Value

End Set
End Property

Public Property xJust() As String Implements iNFCeCancelamento.xJust
Get


            xJust = mvarxJust

        End Get
Set(ByVal Value As String)

mvarxJust = Value

End Set
End Property

Public Property MsgErro() As String Implements iNFCeCancelamento.MsgErro
Get
            MsgErro = mvarMsgErro
        End Get
Set(ByVal Value As String)

mvarMsgErro = Value

End Set
End Property

Public Property MsgRetorno() As String Implements iNFCeCancelamento.MsgRetorno
Get
            MsgRetorno = mvarMsgRetorno
        End Get
Set(ByVal Value As String)

mvarMsgRetorno = Value

End Set
End Property

Public Property verAplic() As String Implements iNFCeCancelamento.verAplic
Get

            verAplic = mvarverAplic

        End Get
Set(ByVal Value As String)

mvarverAplic = Value

End Set
End Property
Public Property dhRegEvento() As String Implements iNFCeCancelamento.dhRegEvento
Get

            dhRegEvento = mvardhRegEvento

        End Get
Set(ByVal Value As String)

mvardhRegEvento = Value

End Set
End Property
Public Property xMotivo() As String Implements iNFCeCancelamento.xMotivo
Get

            xMotivo = mvarxMotivo

        End Get
Set(ByVal Value As String)

mvarxMotivo = Value

End Set
End Property

Public Property Cstat() As String Implements iNFCeCancelamento.Cstat
Get

            Cstat = mvarCstat

        End Get
Set(ByVal Value As String)

mvarCstat = Value

End Set
End Property

Public Property XmlGerado() As String Implements iNFCeCancelamento.XmlGerado
Get

            XmlGerado = mvarXmlGerado

        End Get
Set(ByVal Value As String)

mvarXmlGerado = Value

End Set
End Property
Public Property Lote_cOrgao() As String Implements iNFCeCancelamento.Lote_cOrgao
Get

            Lote_cOrgao = mvarLote_cOrgao

        End Get
Set(ByVal Value As String)

mvarLote_cOrgao = Value

End Set
End Property
Public Property Lote_Cstat() As String Implements iNFCeCancelamento.Lote_Cstat
Get

            Lote_Cstat = mvarLote_Cstat

        End Get
Set(ByVal Value As String)

mvarLote_Cstat = Value

End Set
End Property
Public Property Lote_xMotivo() As String Implements iNFCeCancelamento.Lote_xMotivo
Get

            Lote_xMotivo = mvarLote_xMotivo

        End Get
Set(ByVal Value As String)

mvarLote_xMotivo = Value

End Set
End Property
Public Property nAut() As String Implements iNFCeCancelamento.nAut
Get

            nAut = mvarnAut

        End Get
Set(ByVal Value As String)

mvarnAut = Value

End Set
End Property
Public Property nProt() As String Implements iNFCeCancelamento.nProt
Get

            nProt = mvarnProt

        End Get
Set(ByVal Value As String)

mvarnProt = Value

End Set
End Property
Public Property xEvento() As String Implements iNFCeCancelamento.xEvento
Get

            xEvento = mvarxEvento

        End Get
Set(ByVal Value As String)

mvarxEvento = Value

End Set
End Property
    Public Function Gerar_XML_Cancelamento(ByVal PastaDestino As String, ByVal PastaSchema As String, ByVal CaminhoArquivoLog As String, ByVal UF As MyEnum.C_UF, ByVal Ambiente As Integer, ByVal TpCertificado As TipoCertificado, ByVal ArquivoCertificado_A1 As String, ByVal SenhaCertificado_A1 As String, ByVal NomeCertificado_A3 As String, ByVal IDLiberacao As String) As Boolean Implements iNFCeCancelamento.Gerar_XML_Cancelamento
        Try

            ' Unless IDLiberacao is that fixed literal, it has to equal CodigoLiberacao for the
            ' current CNPJ property. CNPJ is therefore set before the call, and a mismatch returns
            ' False before anything is written.
            If IDLiberacao <> "CODIGO_LIBERACAO_MESTRE" Then
                If IDLiberacao <> CodigoLiberacao(CNPJ) Then
                    MsgErro = "Código de Liberação Inválido Para o CNPJ: " & CNPJ
                    Return False
                End If
            End If


            Dim ArquivoXml As String

            ArquivoXml = ""
            ' Values other than xJust are concatenated without escaping. Their text must not
            ' contain "<" or "&", or the file will not load as XML later.
            ArquivoXml = ArquivoXml & "<evento xmlns=" & Chr(34) & "http://www.portalfiscal.inf.br/nfe" & Chr(34) & " versao=" & Chr(34) & "1.00" & Chr(34) & ">"
            ' The Id is "ID" followed by tpEvento, chNFe and the two-digit nSeqEvento. With
            ' nSeqEvento "1" it ends in "01", while the element at 365 holds 1.
            ArquivoXml = ArquivoXml & "<infEvento Id=" & Chr(34) & "ID" & tpEvento & chNFe & nSeqEvento & Chr(34) & ">"

            ArquivoXml = ArquivoXml & "<cOrgao>" & cOrgao & "</cOrgao>"
            ArquivoXml = ArquivoXml & "<tpAmb>" & tpAmb & "</tpAmb>"
            ArquivoXml = ArquivoXml & "<CNPJ>" & CNPJ & "</CNPJ>"
            ArquivoXml = ArquivoXml & "<chNFe>" & chNFe & "</chNFe>"

            ArquivoXml = ArquivoXml & "<dhEvento>" & dhEvento & "</dhEvento>"
            ArquivoXml = ArquivoXml & "<tpEvento>" & tpEvento & "</tpEvento>"
            ' CInt drops the padding the getter added, so "01" is written as 1.
            ArquivoXml = ArquivoXml & "<nSeqEvento>" & CInt(nSeqEvento) & "</nSeqEvento>"
            ArquivoXml = ArquivoXml & "<verEvento>" & verEvento & "</verEvento>"

            ArquivoXml = ArquivoXml & "<detEvento versao=" & Chr(34) & verEvento & Chr(34) & ">"
            ArquivoXml = ArquivoXml & "<descEvento>Cancelamento</descEvento>"
            ' The nProt element of the request comes from nAut. The nProt property is something
            ' else: Enviar fills it from the service answer.
            ArquivoXml = ArquivoXml & "<nProt>" & nAut & "</nProt>"
            ' xJust is the only value escaped here, so "<" or "&" typed in the justification comes
            ' out as an entity.
            ArquivoXml = ArquivoXml & "<xJust>" & System.Security.SecurityElement.Escape(Me.xJust) & "</xJust>"
            ArquivoXml = ArquivoXml & "</detEvento>"

            ArquivoXml = ArquivoXml & "</infEvento>"
            ArquivoXml = ArquivoXml & "</evento>"


            Dim ArquivoXml_Saida As String
            ' The name depends only on the key. A second cancellation of the same chNFe, even with
            ' another nSeqEvento, lands on the same file.
            ArquivoXml_Saida = PastaDestino & "\" & Me.chNFe & "_Canc.xml"

            ' Set before the write and signing, so XmlGerado holds this path even when a later
            ' step fails.
            XmlGerado = ArquivoXml_Saida


            ' An older file with this name is deleted so the new event fully replaces it.
            If System.IO.File.Exists(ArquivoXml_Saida) Then
                System.IO.File.Delete(ArquivoXml_Saida)
            End If

            ' Append is False and the writer's default UTF-8 encoding is used; WriteLine also adds
            ' a trailing line break after the root element.
            Dim objstream As New System.IO.StreamWriter(ArquivoXml_Saida, False)

            objstream.WriteLine(ArquivoXml)
            objstream.Close()



            ' ASSINA O ARQUIVO
            Dim NFe As New NF_Eletronica
            ' Signing works on the file at this path, so NF_Eletronica.Assinar has to run after
            ' the stream is closed. TipoUri.infEventos is passed along with the certificate
            ' settings.
            If NFe.Assinar(ArquivoXml_Saida, TipoUri.infEventos, TpCertificado, ArquivoCertificado_A1, SenhaCertificado_A1, NomeCertificado_A3, IDLiberacao) = False Then
                MsgErro = "Falha na Assinatura do Arquivo"

                ' The log file is deleted before writing, so after a signing failure it holds only
                ' this one message.
                If System.IO.File.Exists(CaminhoArquivoLog) Then
                    System.IO.File.Delete(CaminhoArquivoLog)
                End If

                EscreveLog(MsgErro, CaminhoArquivoLog)
                Return False
            End If

            Return True


        Catch ex As Exception
            ' Any exception (bad idLote or nSeqEvento, I/O, signing) is reported through MsgErro
            ' instead of being thrown to the caller.
            MsgErro = ex.Message
            Return False
        End Try

    End Function
    Public Function Enviar_XML_Cancelamento(ByVal ArquivoXml As String, ByVal PastaSchema As String, ByVal CaminhoArquivoLog As String, ByVal UF As MyEnum.C_UF, ByVal Ambiente As Integer, ByVal TpCertificado As TipoCertificado, ByVal ArquivoCertificado_A1 As String, ByVal SenhaCertificado_A1 As String, ByVal NomeCertificado_A3 As String, ByVal Contingencia As Boolean, ByVal IDLiberacao As String) As Boolean Implements iNFCeCancelamento.Enviar_XML_Cancelamento
        ' Generated client for the event service. Its Url, header and client certificate are all
        ' filled below before the call at 613.
        Dim NFE_Servico As New n_RecepcaoEvento.RecepcaoEvento

        Dim XmlNota As New XmlDocument


        Dim XmlDados As String
        Dim XmlRetorno As String
        Dim XmlRet As XmlDocument


        Dim Url_NfceRS As String = ""
        Try


            ' The file is expected to hold the signed bare evento left by Gerar. Sending the same
            ' file twice would wrap the envEvento written below inside another envEvento.
            Dim ArqNFe As New XmlTextReader(ArquivoXml)
            ArqNFe.XmlResolver = Nothing
            Dim docNFe As New XmlDocument
            docNFe.Load(ArqNFe)
            ArqNFe.Close()

            ' The declaration, the envEvento root and the padded idLote come first, then the whole
            ' signed evento as it was loaded.
            XmlDados = "<?xml version=" & Chr(34) & "1.0" & Chr(34) & " encoding=" & Chr(34) & "UTF-8" & Chr(34) & " ?>"
            XmlDados = XmlDados & "<envEvento xmlns=" & Chr(34) & "http://www.portalfiscal.inf.br/nfe" & Chr(34) & " versao=" & Chr(34) & "1.00" & Chr(34) & ">"
            XmlDados = XmlDados & "<idLote>" & idLote & "</idLote>"

            XmlDados = XmlDados & docNFe.InnerXml
            XmlDados = XmlDados & "</envEvento>"

            docNFe = Nothing


            ' The release-code check runs after the file was read but before it is overwritten, so
            ' a mismatch leaves the signed evento on disk unchanged.
            If IDLiberacao <> "CODIGO_LIBERACAO_MESTRE" Then
                If IDLiberacao <> CodigoLiberacao(CNPJ) Then
                    MsgErro = "Código de Liberação Inválido Para o CNPJ: " & CNPJ
                    Return False
                End If
            End If


            ' From here on the file at ArquivoXml holds the envEvento batch; Exportar later finds
            ' the evento inside it.
            If System.IO.File.Exists(ArquivoXml) Then
                System.IO.File.Delete(ArquivoXml)
            End If

            Dim objstream As New System.IO.StreamWriter(ArquivoXml, False)

            objstream.WriteLine(XmlDados)
            objstream.Close()

            ' Reloading the written batch makes malformed markup fail here, inside the Try, before
            ' any certificate or network work.
            Dim Arq As New XmlTextReader(ArquivoXml)
            Arq.XmlResolver = Nothing
            Dim DocLote As New XmlDocument
            DocLote.Load(Arq)
            Arq.Close()


            Dim Cert As New System.Security.Cryptography.X509Certificates.X509Certificate2
            ' A1: the certificate and key come from the file with its password; a missing file is
            ' reported before the constructor is tried.
            If TpCertificado = TipoCertificado.A1 Then
                If System.IO.File.Exists(ArquivoCertificado_A1) = False Then
                    MsgErro = "Arquivo de Certificado não Encontrado (" & ArquivoCertificado_A1 & ")"
                    Return False
                End If


                Cert = New System.Security.Cryptography.X509Certificates.X509Certificate2(ArquivoCertificado_A1, SenhaCertificado_A1)
            ElseIf TpCertificado = TipoCertificado.A3 Then
                Cert = New System.Security.Cryptography.X509Certificates.X509Certificate2
                ' A3: the current user's personal store is searched. Only certificates valid now
                ' and marked for digital signature are offered.
                Dim store As New X509Store("MY", StoreLocation.CurrentUser)
                store.Open(OpenFlags.OpenExistingOnly)
                Dim collection As X509Certificate2Collection = store.Certificates
                collection = collection.Find(X509FindType.FindByTimeValid, DateTime.Now, False)

                Dim signingCertificates As X509Certificate2Collection = collection.Find(X509FindType.FindByKeyUsage, X509KeyUsageFlags.DigitalSignature, False)
                ' With no name given, a single-selection dialog opens; cancelling it leaves the
                ' collection empty and the method returns False.
                If NomeCertificado_A3 = "" Then
                    Dim scollection As X509Certificate2Collection = X509Certificate2UI.SelectFromCollection(signingCertificates,
                                 "Certificado(s) Digital(is) disponível(is)",
                                "Selecione o Certificado Digital para uso no Sistema Exemplo
                                                                                Empresa Exemplo (00) 0000-0000",
                                 X509SelectionFlag.SingleSelection)


                    If scollection.Count = 0 Then
                        Cert.Reset()
                        MsgErro = "Nenhum Certificado foi escolhido"
                        Return False
                    End If

                    Cert = scollection(0)
                Else
                    ' With a name given, it must match the subject distinguished name of one of
                    ' the filtered certificates; the first match is used.
                    Dim scollection As X509Certificate2Collection = signingCertificates.Find(X509FindType.FindBySubjectDistinguishedName, NomeCertificado_A3, False)

                    If scollection.Count = 0 Then
                        MsgErro = "O Certificado informado: " & Chr(13) & Chr(10) & "**//" & Chr(13) & Chr(10) & NomeCertificado_A3 & Chr(13) & Chr(10) & "**//" & Chr(13) & Chr(10) & "É Inválido"
                        Cert.Reset()
                        Return False
                    End If

                    Cert = scollection(0)
                    store.Close()
                End If

            End If



            ' The endpoint depends on environment and state. A state not listed keeps whatever Url
            ' the client already had, and states set to "" are turned away at 597.
            If Ambiente = MyEnum.TP_Ambiente.Producao Then
                If UF = MyEnum.C_UF.AM Then NFE_Servico.Url = "https://nfce.sefaz.am.gov.br/nfce-services/services/RecepcaoEvento"
                If UF = MyEnum.C_UF.CE Then NFE_Servico.Url = ""
                If UF = MyEnum.C_UF.GO Then NFE_Servico.Url = "https://nfe.sefaz.go.gov.br/nfe/services/v2/RecepcaoEvento?wsdl"
                If UF = MyEnum.C_UF.MT Then NFE_Servico.Url = "https://nfce.sefaz.mt.gov.br/nfcews/services/RecepcaoEvento?wsdl"
                If UF = MyEnum.C_UF.MS Then NFE_Servico.Url = "https://nfce.fazenda.ms.gov.br/producao/services2/RecepcaoEvento"
                If UF = MyEnum.C_UF.MG Then NFE_Servico.Url = ""
                If UF = MyEnum.C_UF.PR Then NFE_Servico.Url = "https://nfce.fazenda.pr.gov.br/nfce/NFeRecepcaoEvento?wsdl"
                If UF = MyEnum.C_UF.RS Then NFE_Servico.Url = "https://nfce.sefazrs.rs.gov.br/ws/recepcaoevento/recepcaoevento.asmx"
                If UF = MyEnum.C_UF.SP Then NFE_Servico.Url = "https://nfce.fazenda.sp.gov.br/ws/recepcaoevento.asmx"

                ' One shared address serves every state in the list that follows; 569 does the
                ' same for testing.
                Url_NfceRS = "https://nfce.svrs.rs.gov.br/ws/recepcaoevento/recepcaoevento.asmx"

                If UF = MyEnum.C_UF.AC_SVRS Then NFE_Servico.Url = Url_NfceRS
                If UF = MyEnum.C_UF.AL_SVRS Then NFE_Servico.Url = Url_NfceRS
                If UF = MyEnum.C_UF.AP_SVRS Then NFE_Servico.Url = Url_NfceRS
                If UF = MyEnum.C_UF.BA Then NFE_Servico.Url = Url_NfceRS
                If UF = MyEnum.C_UF.DF_SVRS Then NFE_Servico.Url = Url_NfceRS
                If UF = MyEnum.C_UF.ES Then NFE_Servico.Url = Url_NfceRS

                If UF = MyEnum.C_UF.MA_SVAN Then NFE_Servico.Url = Url_NfceRS
                If UF = MyEnum.C_UF.PA Then NFE_Servico.Url = Url_NfceRS
                If UF = MyEnum.C_UF.PB_SVRS Then NFE_Servico.Url = Url_NfceRS
                If UF = MyEnum.C_UF.PE Then NFE_Servico.Url = Url_NfceRS

                If UF = MyEnum.C_UF.PI_SRVS Then NFE_Servico.Url = Url_NfceRS
                If UF = MyEnum.C_UF.RJ_SVRS Then NFE_Servico.Url = Url_NfceRS
                If UF = MyEnum.C_UF.RN_SVRS Then NFE_Servico.Url = Url_NfceRS
                If UF = MyEnum.C_UF.RO_SVRS Then NFE_Servico.Url = Url_NfceRS
                If UF = MyEnum.C_UF.RR_SVRS Then NFE_Servico.Url = Url_NfceRS
                If UF = MyEnum.C_UF.SC_SVRS Then NFE_Servico.Url = Url_NfceRS

                If UF = MyEnum.C_UF.SE_SVRS Then NFE_Servico.Url = Url_NfceRS
                If UF = MyEnum.C_UF.TO_SVRS Then NFE_Servico.Url = Url_NfceRS

            End If

            ' Same table for the testing environment; it has to be kept in step with the
            ' production block when a state is added.
            If Ambiente = MyEnum.TP_Ambiente.Homologacao Then
                If UF = MyEnum.C_UF.AM Then NFE_Servico.Url = "https://homnfce.sefaz.am.gov.br/nfce-services/services/RecepcaoEvento"
                If UF = MyEnum.C_UF.CE Then NFE_Servico.Url = ""
                If UF = MyEnum.C_UF.GO Then NFE_Servico.Url = "https://homolog.sefaz.go.gov.br/nfe/services/v2/RecepcaoEvento?wsdl"
                If UF = MyEnum.C_UF.MT Then NFE_Servico.Url = "https://homologacao.sefaz.mt.gov.br/nfcews/services/RecepcaoEvento"
                If UF = MyEnum.C_UF.MS Then NFE_Servico.Url = "https://homologacao.nfce.fazenda.ms.gov.br/homologacao/services2/RecepcaoEvento"
                If UF = MyEnum.C_UF.MG Then NFE_Servico.Url = ""
                If UF = MyEnum.C_UF.PR Then NFE_Servico.Url = "https://homologacao.nfce.fazenda.pr.gov.br/nfce/NFeRecepcaoEvento?wsdl"
                If UF = MyEnum.C_UF.RS Then NFE_Servico.Url = "https://nfce-homologacao.sefazrs.rs.gov.br/ws/recepcaoevento/recepcaoevento.asmx"
                If UF = MyEnum.C_UF.SP Then NFE_Servico.Url = "https://homologacao.nfce.fazenda.sp.gov.br/ws/recepcaoevento.asmx"

                Url_NfceRS = "https://nfce-homologacao.svrs.rs.gov.br/ws/recepcaoevento/recepcaoevento.asmx"

                If UF = MyEnum.C_UF.AC_SVRS Then NFE_Servico.Url = Url_NfceRS
                If UF = MyEnum.C_UF.AL_SVRS Then NFE_Servico.Url = Url_NfceRS
                If UF = MyEnum.C_UF.AP_SVRS Then NFE_Servico.Url = Url_NfceRS
                If UF = MyEnum.C_UF.BA Then NFE_Servico.Url = Url_NfceRS
                If UF = MyEnum.C_UF.DF_SVRS Then NFE_Servico.Url = Url_NfceRS
                If UF = MyEnum.C_UF.ES Then NFE_Servico.Url = Url_NfceRS

                If UF = MyEnum.C_UF.MA_SVAN Then NFE_Servico.Url = Url_NfceRS
                If UF = MyEnum.C_UF.PA Then NFE_Servico.Url = Url_NfceRS
                If UF = MyEnum.C_UF.PB_SVRS Then NFE_Servico.Url = Url_NfceRS
                If UF = MyEnum.C_UF.PE Then NFE_Servico.Url = Url_NfceRS

                If UF = MyEnum.C_UF.PI_SRVS Then NFE_Servico.Url = Url_NfceRS
                If UF = MyEnum.C_UF.RJ_SVRS Then NFE_Servico.Url = Url_NfceRS
                If UF = MyEnum.C_UF.RN_SVRS Then NFE_Servico.Url = Url_NfceRS
                If UF = MyEnum.C_UF.RO_SVRS Then NFE_Servico.Url = Url_NfceRS
                If UF = MyEnum.C_UF.RR_SVRS Then NFE_Servico.Url = Url_NfceRS
                If UF = MyEnum.C_UF.SC_SVRS Then NFE_Servico.Url = Url_NfceRS

                If UF = MyEnum.C_UF.SE_SVRS Then NFE_Servico.Url = Url_NfceRS
                If UF = MyEnum.C_UF.TO_SVRS Then NFE_Servico.Url = Url_NfceRS


            End If


            ' Err.Raise throws, so control goes straight to the Catch. MsgErro then begins with
            ' "Linha: " and the Err.Erl value, which is still 0 because no numbered label has run
            ' yet.
            If NFE_Servico.Url = "" Then Err.Raise(999, "DLL", "Atenção UF " & UF & " Não Suportada entre em Contato com o Desenvolvedor ")


            ' The SOAP header carries data version "1.00" and the UF enum value as cUF; Option
            ' Strict Off allows that implicit conversion.
            Dim Cabecalho As New n_RecepcaoEvento.nfeCabecMsg
            Cabecalho.versaoDados = "1.00"
            Cabecalho.cUF = UF

            NFE_Servico.nfeCabecMsgValue = Cabecalho

            Cabecalho = Nothing

            XmlNota.XmlResolver = Nothing
            ' The batch is parsed again into a separate document that is handed to the service,
            ' with no resolver so nothing external is fetched.
            XmlNota.LoadXml(DocLote.InnerXml)

            ' The chosen certificate is attached to the client for the TLS connection of this
            ' call.
            NFE_Servico.ClientCertificates.Add(Cert)

            ' Only the children of the returned node are kept, so the reply's own root element is
            ' lost and rebuilt below.
            XmlRetorno = NFE_Servico.nfeRecepcaoEvento(XmlNota).InnerXml
            ' Inner default-namespace declarations are removed, so every element inherits the
            ' namespace of the new root and tag lookups by plain name match.
            XmlRetorno = XmlRetorno.Replace(" xmlns=" & Chr(34) & "http://www.portalfiscal.inf.br/nfe" & Chr(34), "")
            XmlRetorno = "<retEnvEvento versao=" & Chr(34) & "1.00" & Chr(34) & " xmlns=" & Chr(34) & "http://www.portalfiscal.inf.br/nfe" & Chr(34) & ">" & XmlRetorno
            XmlRetorno = XmlRetorno & "</retEnvEvento>"

            ' Stored before parsing, so the raw answer is available to the caller even if reading
            ' a field below fails.
            MsgRetorno = XmlRetorno

            XmlRet = New XmlDocument
            XmlRet.XmlResolver = Nothing
            XmlRet.LoadXml(XmlRetorno)

            ' GetElementsByTagName searches the whole answer, so index 0 is the batch-level
            ' element and index 1 the event-level one. A reply without the event part makes index
            ' 1 return Nothing and InnerText throw. The numeric labels let Err.Erl in the Catch
            ' name the step that failed.
            Dim ListaRetorno As XmlNodeList

            ' <retEnvEvento>
91000:          ListaRetorno = XmlRet.GetElementsByTagName("cOrgao")
91001:          Lote_cOrgao = ListaRetorno(0).InnerText
91002:          ListaRetorno = XmlRet.GetElementsByTagName("cStat")
91003:          Lote_Cstat = ListaRetorno(0).InnerText
91004:
91005:          ListaRetorno = XmlRet.GetElementsByTagName("xMotivo")
91006:          Lote_xMotivo = ListaRetorno(0).InnerText
91007:          ListaRetorno = XmlRet.GetElementsByTagName("tpAmb")
91008:          tpAmb = ListaRetorno(1).InnerText
91009:          ListaRetorno = XmlRet.GetElementsByTagName("verAplic")
91010:          verAplic = ListaRetorno(1).InnerText
91011:          ListaRetorno = XmlRet.GetElementsByTagName("cStat")
91012:          Cstat = ListaRetorno(1).InnerText
91013:          ListaRetorno = XmlRet.GetElementsByTagName("xMotivo")
91014:          xMotivo = ListaRetorno(1).InnerText
91015:          ListaRetorno = XmlRet.GetElementsByTagName("dhRegEvento")
91016:          dhRegEvento = ListaRetorno(0).InnerText

91017:          If Cstat = "135" Then

                ' xEvento is read only if present; a missing one leaves the previous value in
                ' place rather than failing the call.
                Try
91018:                  ListaRetorno = XmlRet.GetElementsByTagName("xEvento")
91019:                  xEvento = ListaRetorno(0).InnerText
                Catch : End Try
91020:              ListaRetorno = XmlRet.GetElementsByTagName("nProt")
91021:              nProt = ListaRetorno(0).InnerText
            Else
91022:              xEvento = ""
91023:              nProt = ""

            End If

            ' Returning True means only that a reply was received and parsed. The outcome is in
            ' Cstat and Lote_Cstat, and nProt is set only when Cstat is "135".
            XmlRet = Nothing

            Return True

        Catch ex As Exception
            ' Err.Erl is the last numeric label passed before the error, so a failure while
            ' reading the event cStat shows as 91011 followed by the description.
            MsgErro = "Linha: " & Err.Erl & Err.Description
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Rewrites the batch file from Enviar as a procEventoNFe. It uses the signed evento plus the
    ''' answer properties (tpAmb, verAplic, Cstat, xMotivo, dhRegEvento, nProt, xEvento) that Enviar
    ''' stored on this instance.
    ''' </summary>
    Public Function Exportar_XML_Cancelamento(ByVal ArquivoXML As String, ByVal PastaSchema As String, ByVal CaminhoArquivoLog As String) As Boolean Implements iNFCeCancelamento.Exportar_XML_Cancelamento
        Try
            Dim XmlDados As String

            Dim XmlRetorno As String


            Dim docNFe As New XmlTextReader(ArquivoXML)
            docNFe.XmlResolver = Nothing
            Dim doc As New XmlDocument
            doc.Load(docNFe)
            docNFe.Close()

            ' Only the signed evento is kept from the envEvento batch, without its declaration,
            ' idLote or envEvento wrapper.
            XmlDados = doc.GetElementsByTagName("evento")(0).OuterXml

            XmlRetorno = "<?xml version=" & Chr(34) & "1.0" & Chr(34) & " encoding=" & Chr(34) & "UTF-8" & Chr(34) & " ?>"
            ' The retEvento is rebuilt from properties rather than copied from the reply, so it
            ' holds exactly the fields set below in this order.
            XmlRetorno = XmlRetorno & "<procEventoNFe xmlns=" & Chr(34) & "http://www.portalfiscal.inf.br/nfe" & Chr(34) & " versao=" & Chr(34) & "1.00" & Chr(34) & ">"
            XmlRetorno = XmlRetorno & XmlDados
            XmlRetorno = XmlRetorno & "<retEvento versao=" & Chr(34) & "1.00" & Chr(34) & " xmlns=" & Chr(34) & "http://www.portalfiscal.inf.br/nfe" & Chr(34) & ">"
            XmlRetorno = XmlRetorno & "<infEvento>"
            XmlRetorno = XmlRetorno & "<tpAmb>" & tpAmb & "</tpAmb>"
            XmlRetorno = XmlRetorno & "<verAplic>" & verAplic & "</verAplic>"

            ' The request cOrgao is written here, not Lote_cOrgao from the reply.
            XmlRetorno = XmlRetorno & "<cOrgao>" & cOrgao & "</cOrgao>"
            XmlRetorno = XmlRetorno & "<cStat>" & Cstat & "</cStat>"
            XmlRetorno = XmlRetorno & "<xMotivo>" & xMotivo & "</xMotivo>"

            XmlRetorno = XmlRetorno & "<chNFe>" & chNFe & "</chNFe>"
            XmlRetorno = XmlRetorno & "<tpEvento>" & tpEvento & "</tpEvento>"

            ' The element is left out whenever xEvento is empty, as it is after a reply whose
            ' Cstat was not "135".
            If xEvento <> "" Then XmlRetorno = XmlRetorno & "<xEvento>" & xEvento & "</xEvento>"

            ' Same CInt conversion as at 365, so a stored "01" is written as 1.
            XmlRetorno = XmlRetorno & "<nSeqEvento>" & CInt(nSeqEvento) & "</nSeqEvento>"
            XmlRetorno = XmlRetorno & "<dhRegEvento>" & dhRegEvento & "</dhRegEvento>"
            ' After a reply whose Cstat was not "135", nProt is "" and the element is written
            ' empty.
            XmlRetorno = XmlRetorno & "<nProt>" & nProt & "</nProt>"
            XmlRetorno = XmlRetorno & "</infEvento>"
            XmlRetorno = XmlRetorno & "</retEvento>"
            XmlRetorno = XmlRetorno & "</procEventoNFe>"

            ' The envEvento batch is replaced, so this file cannot be sent again with Enviar
            ' afterwards.
            If System.IO.File.Exists(ArquivoXML) Then
                System.IO.File.Delete(ArquivoXML)
            End If

            Dim objstream As New System.IO.StreamWriter(ArquivoXML, False)

            objstream.WriteLine(XmlRetorno)
            objstream.Close()


            Return True


        Catch ex As Exception
            MsgErro = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Creates the log file or appends to it, one line per message; Gerar deletes the file just
    ''' before calling this, so in practice it holds a single message.
    ''' </summary>
    Private Sub EscreveLog(ByVal Texto As String, ByVal ArquivoLog As String)
        Dim Arquivo As StreamWriter

        If System.IO.File.Exists(ArquivoLog) = False Then
            Arquivo = System.IO.File.CreateText(ArquivoLog)
        Else
            Arquivo = System.IO.File.AppendText(ArquivoLog)
        End If


        Arquivo.WriteLine(Texto)

        'Escrevendo no arquivo
        Arquivo.Close()

    End Sub
End Class
