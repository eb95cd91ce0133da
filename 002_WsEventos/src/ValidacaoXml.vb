Imports System.Security.Cryptography.X509Certificates
Imports System.Runtime.InteropServices
Imports System.Web.Services
Imports System.Collections
Imports System.IO.Compression
Imports System.Xml
Imports System.IO

''' <summary>
''' Validates an XML file against one XSD chosen by TP_Validacao and logs the outcome; Resultado and
''' ArquivoLog are shared with ValidationEventHandler during a run.
''' </summary>
Public Class ValidacaoXml
    Implements IValida
    Private Resultado As Boolean
    Private ArquivoLog As String

    Public Function ValidaXml(ByVal ArquivoXml As String, _
                              ByVal PastaSchema As String, _
                              ByVal CaminhoArquivoLog As String, _
                              ByVal Tipo As TP_Validacao) As Boolean Implements IValida.ValidaXml

        ' Kept in a field because ValidationEventHandler, called while reading, has no other way
        ' to reach the log path.
        ArquivoLog = CaminhoArquivoLog

        ' Deleting first means the log afterwards holds only this run's messages.
        If File.Exists(CaminhoArquivoLog) Then
            File.Delete(CaminhoArquivoLog)
        End If

        ' Drops one trailing backslash so the joins below add exactly one separator, e.g. C:\xsd\
        ' becomes C:\xsd.
        If Right(PastaSchema, 1) = "\" Then
            PastaSchema = Mid(PastaSchema, 1, Len(PastaSchema) - 1)
        End If

        Dim NomeArquivoSchema As String = ""

        If Tipo = TP_Validacao.CCe_NFe Then
            NomeArquivoSchema = PastaSchema & "\CCe_v1.00.xsd"
        ElseIf Tipo = TP_Validacao.CCe_CTe Then
            NomeArquivoSchema = PastaSchema & "\eventoCTe_v2.00.xsd"
        ElseIf Tipo = TP_Validacao.Lote_CCe Then
            NomeArquivoSchema = PastaSchema & "\envCCe_v1.00.xsd"
        ElseIf Tipo = TP_Validacao.Lote_CCe_CTe Then
            NomeArquivoSchema = PastaSchema & "\eventoCTe_v2.00.xsd"
        ElseIf Tipo = TP_Validacao.Proc_Evento Then
            NomeArquivoSchema = PastaSchema & "\procCCeNFe_v1.00.xsd"
        ElseIf Tipo = TP_Validacao.ConsultaNFeDest Then
            NomeArquivoSchema = PastaSchema & "\consNFeDest_v1.01.xsd"
        ElseIf Tipo = TP_Validacao.Manifestacao Then
            NomeArquivoSchema = PastaSchema & "\e210210_v1.00.xsd"
        ElseIf Tipo = TP_Validacao.Proc_Evento_CTe Then
            NomeArquivoSchema = PastaSchema & "\procEventoCTe_v2.00.xsd"
        End If

        ' Returns False before reading anything when the schema file is absent, after logging the
        ' missing path.
        If Not File.Exists(NomeArquivoSchema) Then
            EscreveLog("O Arquivo " & NomeArquivoSchema & " Não Encontrado no Diretório " & PastaSchema, CaminhoArquivoLog)
            Resultado = False
            Return False
        Else
            ' Starts as True; any validation event sets it to False while the file is read.
            Resultado = True
        End If

        Dim settings As XmlReaderSettings = New XmlReaderSettings()
        AddHandler settings.ValidationEventHandler, AddressOf ValidationEventHandler
        Try
            settings.ValidationType = ValidationType.Schema
            Using LeitorSchema As XmlReader = XmlReader.Create(NomeArquivoSchema)
            ' CTe types register the schema under the CTe namespace and the rest under the NFe
            ' one, so the document must use the matching namespace for its elements to be checked.
            If Tipo = TP_Validacao.CCe_CTe Or Tipo = TP_Validacao.Lote_CCe_CTe Or Tipo = TP_Validacao.Proc_Evento_CTe Then
                settings.Schemas.Add("http://www.portalfiscal.inf.br/cte", LeitorSchema)
            Else
                settings.Schemas.Add("http://www.portalfiscal.inf.br/nfe", LeitorSchema)
            End If
            End Using
            ' Reading to the end drives validation; schema problems arrive through the handler,
            ' while malformed XML or a missing file throws into the Catch.
            Using vr As XmlReader = XmlReader.Create(ArquivoXml, settings)
                While vr.Read()
                End While
            End Using
            ' Returns what the handler left, logging success only when no event fired.
            ValidaXml = Resultado
            If Resultado Then
                EscreveLog("Arquivo Validado com Sucesso", CaminhoArquivoLog)
            End If

        Catch e As Exception
            ValidaXml = False
            EscreveLog(e.Message, ArquivoLog)
        End Try
    End Function

    ''' <summary>
    ''' Strips the NFe and CTe namespace prefixes, appends the line number, logs the text, and marks
    ''' the run failed for warnings as well as errors.
    ''' </summary>
    Public Sub ValidationEventHandler(ByVal sender As Object, ByVal args As System.Xml.Schema.ValidationEventArgs)
        Dim msg As String = args.Message.Replace("http://www.portalfiscal.inf.br/nfe:", "")
        msg = msg.Replace("http://www.portalfiscal.inf.br/cte:", "")
        Resultado = False

        msg = msg & "(" & args.Exception.LineNumber & ")"
        EscreveLog("Erro de Validação : " & msg, ArquivoLog)

        ' Only warnings show a modal message box, which blocks until dismissed; errors are just
        ' logged.
        If args.Severity = XmlSeverityType.Warning Then
            MsgBox("Nenhum arquivo de Schema foi encontrado para efetuar a validação...")
        ElseIf args.Severity = XmlSeverityType.Error Then
        End If

        msg = Nothing

    End Sub
    ''' <summary>
    ''' Checks the signature on the first node in tagVal with the first certificate from that
    ''' signature's own KeyInfo; needs a non-empty list, a Signature element, and an X509 clause
    ''' first in KeyInfo.
    ''' </summary>
    Private Function CheckSignatureNFe(ByVal tagVal As XmlNodeList) As Boolean
        'Proc_Aut A resposta do Estado refere-se ao SIGNATURE da NFe sem 
        'Prot, entao precisa pegar este Prot e tirar para 
        'depois verificar a Assinatura
        Dim ConteudoXml As String = tagVal.Item(0).OuterXml

        Dim doc As New XmlDocument
        ' Whitespace is kept because reformatting the XML would change the signed content and fail
        ' the digest check.
        doc.PreserveWhitespace = True
        doc.LoadXml(ConteudoXml)

        Dim SignedXml As New System.Security.Cryptography.Xml.SignedXml(doc)
        Dim nodeList As XmlNodeList = doc.GetElementsByTagName("Signature")
        SignedXml.LoadXml(CType(nodeList(0), XmlElement))

        Dim enumerationKeyInfo As IEnumerator = SignedXml.KeyInfo.GetEnumerator()

        enumerationKeyInfo.MoveNext()
        Dim RSA_Pub As System.Security.Cryptography.Xml.KeyInfoX509Data = enumerationKeyInfo.Current
        Dim pubCert As X509Certificate2 = RSA_Pub.Certificates(0)


        Return SignedXml.CheckSignature(pubCert.PublicKey.Key)
    End Function

End Class
