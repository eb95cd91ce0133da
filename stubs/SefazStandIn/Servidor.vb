' SefazStandIn: a small working replacement for the SEFAZ web services (the states' NF-e/NFC-e
' services and the national environment), which cannot be reached from here. For the tests and
' the example only; it is not part of the libraries.
'
' It is an HTTP proxy on 127.0.0.1: a client reaches it through its proxy setting, it answers
' "CONNECT host:443" with 200 for every host name and then speaks TLS itself, with a server
' certificate made by openssl when it starts. It asks for the client certificate and refuses a
' request that brings none, as the real services do. It reads the SOAP 1.1 or 1.2 request, finds
' the operation from the SOAP action and answers in the same SOAP version with the reply element
' the proxy classes expect; the reply message itself is computed from the request (Respostas.vb).
Imports System.IO
Imports System.Net
Imports System.Net.Security
Imports System.Net.Sockets
Imports System.Security.Authentication
Imports System.Security.Cryptography.X509Certificates
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Threading
Imports System.Xml

Public Class Servidor
    Private Const SenhaPfx As String = "standin"

    Private mListener As TcpListener
    Private mCertificado As X509Certificate2
    Private mPorta As Integer

    ''' <summary>Runs the stand-in on the port given (8443 when none) until the process is killed.</summary>
    Public Shared Sub Main(ByVal args() As String)
        Dim s As New Servidor
        s.Start(If(args.Length > 0, CInt(args(0)), 8443))
        Console.WriteLine("SefazStandIn escutando em 127.0.0.1:" & s.Porta & " (use http_proxy/https_proxy=http://127.0.0.1:" & s.Porta & ")")
        Thread.Sleep(Timeout.Infinite)
    End Sub

    Public ReadOnly Property Porta() As Integer
        Get
            Return mPorta
        End Get
    End Property

    ''' <summary>Starts listening on 127.0.0.1; port 0 takes any free port. Returns the port.</summary>
    Public Function Start(ByVal Porta As Integer) As Integer
        mCertificado = CriaCertificado()
        mListener = New TcpListener(IPAddress.Loopback, Porta)
        mListener.Start()
        mPorta = CType(mListener.LocalEndpoint, IPEndPoint).Port
        Dim t As New Thread(AddressOf Aceita)
        t.IsBackground = True
        t.Start()
        Return mPorta
    End Function

    Public Sub [Stop]()
        mListener.Stop()
    End Sub

    Private Function CriaCertificado() As X509Certificate2
        Dim pasta As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "sefaz-standin-" & Guid.NewGuid().ToString("N"))).FullName
        Try
            Openssl(pasta, "req -x509 -newkey rsa:2048 -nodes -keyout s.key -out s.crt -days 30 -subj /CN=SefazStandIn")
            Openssl(pasta, "pkcs12 -export -in s.crt -inkey s.key -out s.pfx -passout pass:" & SenhaPfx & " -certpbe PBE-SHA1-3DES -keypbe PBE-SHA1-3DES -macalg sha1")
            Return New X509Certificate2(Path.Combine(pasta, "s.pfx"), SenhaPfx)
        Finally
            Directory.Delete(pasta, True)
        End Try
    End Function

    ''' <summary>Runs openssl in Pasta; throws with its error text when it fails. The test fixture uses it too.</summary>
    Public Shared Sub Openssl(ByVal Pasta As String, ByVal Argumentos As String)
        Dim info As New ProcessStartInfo("openssl", Argumentos) With {.WorkingDirectory = Pasta, .UseShellExecute = False, .RedirectStandardError = True}
        Using p As Process = Process.Start(info)
            Dim erro As String = p.StandardError.ReadToEnd()
            p.WaitForExit()
            If p.ExitCode <> 0 Then Throw New InvalidOperationException("openssl " & Argumentos & ": " & erro)
        End Using
    End Sub

    Private Sub Aceita()
        Do
            Dim cliente As TcpClient
            Try
                cliente = mListener.AcceptTcpClient()
            Catch ex As Exception
                Return ' Stop
            End Try
            Dim t As New Thread(Sub() Atende(cliente))
            t.IsBackground = True
            t.Start()
        Loop
    End Sub

    Private Sub Atende(ByVal cliente As TcpClient)
        Using cliente
            Try
                Dim rede As Stream = cliente.GetStream()
                Dim cabecalho As List(Of String) = LeCabecalho(rede)
                If cabecalho Is Nothing Then Return
                If Not cabecalho(0).StartsWith("CONNECT ") Then
                    EscreveResposta(rede, "405 Method Not Allowed", "text/plain", "Use CONNECT (proxy HTTPS)")
                    Return
                End If
                EscreveTexto(rede, "HTTP/1.1 200 Connection established" & vbCrLf & vbCrLf)
                ' Any client certificate is taken; the request is refused below when none came.
                Using tls As New SslStream(rede, False, Function(s, c, ch, e) True)
                    tls.AuthenticateAsServer(mCertificado, True, SslProtocols.Tls Or SslProtocols.Tls11 Or SslProtocols.Tls12, False)
                    Do
                        cabecalho = LeCabecalho(tls)
                        If cabecalho Is Nothing Then Exit Do
                        Responde(tls, cabecalho)
                    Loop
                End Using
            Catch ex As Exception
                ' The client closed the connection or the TLS handshake failed.
            End Try
        End Using
    End Sub

    ''' <summary>One HTTP request on the TLS stream: the SOAP envelope in, the SOAP reply out.</summary>
    Private Sub Responde(ByVal tls As SslStream, ByVal cabecalho As List(Of String))
        If Campo(cabecalho, "Expect").ToLower() = "100-continue" Then EscreveTexto(tls, "HTTP/1.1 100 Continue" & vbCrLf & vbCrLf)
        Dim corpo As String = LeCorpo(tls, cabecalho)
        If tls.RemoteCertificate Is Nothing Then
            EscreveResposta(tls, "403 Forbidden", "text/plain; charset=utf-8", "Certificado digital do cliente nao informado")
            Return
        End If

        Dim doc As New XmlDocument
        doc.LoadXml(corpo)
        Dim envelope As XmlElement = doc.DocumentElement
        Dim soap12 As Boolean = (envelope.NamespaceURI = "http://www.w3.org/2003/05/soap-envelope")
        Dim tipo As String = If(soap12, "application/soap+xml; charset=utf-8", "text/xml; charset=utf-8")
        Dim soapHeader As XmlElement = Filho(envelope, "Header")
        Dim elemento As XmlElement = Filho(Filho(envelope, "Body"), Nothing)
        Dim svcns As String = elemento.NamespaceURI

        ' SOAP 1.1: SOAPAction header; SOAP 1.2: action="..." in Content-Type; else the body element.
        Dim acao As String = Campo(cabecalho, "SOAPAction").Trim(""""c)
        Dim m As Match = Regex.Match(Campo(cabecalho, "Content-Type"), "action=""?([^"";]*)")
        If acao = "" AndAlso m.Success Then acao = m.Groups(1).Value
        Dim op As String = If(acao = "", elemento.LocalName, acao.Substring(acao.LastIndexOf("/"c) + 1))

        ' Bare: <nfeDadosMsg> (sceDadosMsg, cteDadosMsg) holds the message. 1G Wrapped:
        ' <op><nfeCabecMsg/><nfeDadosMsg>escaped xml</nfeDadosMsg></op>.
        Dim bare As Boolean = elemento.LocalName.EndsWith("DadosMsg")
        Dim mensagem As XmlElement
        If bare Then
            mensagem = Filho(elemento, Nothing)
        Else
            Dim dados As New XmlDocument
            dados.LoadXml(Filho(elemento, "nfeDadosMsg").InnerText)
            mensagem = dados.DocumentElement
        End If

        Dim retorno As String = If(mensagem Is Nothing, Nothing, Respostas.Responde(mensagem))
        Dim conteudo As String
        Dim status As String = "200 OK"
        If retorno Is Nothing Then
            status = "500 Internal Server Error"
            Dim motivo As String = "Mensagem nao atendida pelo SefazStandIn: " & If(mensagem Is Nothing, op, mensagem.LocalName)
            If soap12 Then
                conteudo = "<soap:Fault><soap:Code><soap:Value>soap:Sender</soap:Value></soap:Code><soap:Reason><soap:Text xml:lang=""pt-BR"">" & motivo & "</soap:Text></soap:Reason></soap:Fault>"
            Else
                conteudo = "<soap:Fault><faultcode>soap:Client</faultcode><faultstring>" & motivo & "</faultstring></soap:Fault>"
            End If
        ElseIf bare Then
            Dim nome As String = If(svcns.EndsWith("4"), "nfeResultMsg", op & "Result")
            conteudo = "<" & nome & " xmlns=""" & svcns & """>" & retorno & "</" & nome & ">"
        Else
            conteudo = "<" & op & "Response xmlns=""" & svcns & """><" & op & "Result>" & System.Security.SecurityElement.Escape(retorno) & "</" & op & "Result></" & op & "Response>"
        End If

        Dim envelopeResposta As New StringBuilder
        envelopeResposta.Append("<?xml version=""1.0"" encoding=""utf-8""?><soap:Envelope xmlns:soap=""" & envelope.NamespaceURI & """>")
        ' The SOAP header (nfeCabecMsg, InOut in the proxies) goes back as it came.
        If soapHeader IsNot Nothing AndAlso retorno IsNot Nothing Then envelopeResposta.Append("<soap:Header>" & soapHeader.InnerXml & "</soap:Header>")
        envelopeResposta.Append("<soap:Body>" & conteudo & "</soap:Body></soap:Envelope>")
        EscreveResposta(tls, status, tipo, envelopeResposta.ToString())
    End Sub

    ''' <summary>The first child element named Nome (any namespace), or the first child element when Nome is Nothing.</summary>
    Private Shared Function Filho(ByVal Pai As XmlElement, ByVal Nome As String) As XmlElement
        If Pai Is Nothing Then Return Nothing
        For Each n As XmlNode In Pai.ChildNodes
            If TypeOf n Is XmlElement AndAlso (Nome Is Nothing OrElse n.LocalName = Nome) Then Return CType(n, XmlElement)
        Next
        Return Nothing
    End Function

    ''' <summary>The request line and header lines up to the empty line; Nothing at the end of the stream.</summary>
    Private Shared Function LeCabecalho(ByVal s As Stream) As List(Of String)
        Dim linhas As New List(Of String)
        Do
            Dim linha As String = LeLinha(s)
            If linha Is Nothing Then Return Nothing
            If linha = "" Then
                If linhas.Count > 0 Then Return linhas
            Else
                linhas.Add(linha)
            End If
        Loop
    End Function

    Private Shared Function LeLinha(ByVal s As Stream) As String
        Dim bytes As New List(Of Byte)
        Do
            Dim b As Integer = s.ReadByte()
            If b < 0 Then Return If(bytes.Count = 0, Nothing, Encoding.ASCII.GetString(bytes.ToArray()))
            If b = 10 Then Return Encoding.ASCII.GetString(bytes.ToArray()).TrimEnd(ChrW(13))
            bytes.Add(CByte(b))
        Loop
    End Function

    Private Shared Function Campo(ByVal Cabecalho As List(Of String), ByVal Nome As String) As String
        For Each linha As String In Cabecalho
            Dim p As Integer = linha.IndexOf(":"c)
            If p > 0 AndAlso String.Equals(linha.Substring(0, p).Trim(), Nome, StringComparison.OrdinalIgnoreCase) Then Return linha.Substring(p + 1).Trim()
        Next
        Return ""
    End Function

    ''' <summary>The body by Content-Length, or chunked when the client sends it so.</summary>
    Private Shared Function LeCorpo(ByVal s As Stream, ByVal Cabecalho As List(Of String)) As String
        Dim corpo As New MemoryStream
        If Campo(Cabecalho, "Transfer-Encoding").ToLower().Contains("chunked") Then
            Do
                Dim tamanho As Integer = Convert.ToInt32(LeLinha(s).Split(";"c)(0).Trim(), 16)
                If tamanho = 0 Then
                    While LeLinha(s) <> "" : End While
                    Exit Do
                End If
                LeBytes(s, tamanho, corpo)
                LeLinha(s)
            Loop
        ElseIf Campo(Cabecalho, "Content-Length") <> "" Then
            LeBytes(s, CInt(Campo(Cabecalho, "Content-Length")), corpo)
        End If
        Return Encoding.UTF8.GetString(corpo.ToArray())
    End Function

    Private Shared Sub LeBytes(ByVal s As Stream, ByVal Quantos As Integer, ByVal Destino As MemoryStream)
        Dim buffer(8191) As Byte
        While Quantos > 0
            Dim lidos As Integer = s.Read(buffer, 0, Math.Min(buffer.Length, Quantos))
            If lidos <= 0 Then Throw New EndOfStreamException()
            Destino.Write(buffer, 0, lidos)
            Quantos -= lidos
        End While
    End Sub

    Private Shared Sub EscreveResposta(ByVal s As Stream, ByVal Status As String, ByVal Tipo As String, ByVal Corpo As String)
        Dim bytes As Byte() = Encoding.UTF8.GetBytes(Corpo)
        EscreveTexto(s, "HTTP/1.1 " & Status & vbCrLf & "Content-Type: " & Tipo & vbCrLf & "Content-Length: " & bytes.Length & vbCrLf & vbCrLf)
        s.Write(bytes, 0, bytes.Length)
        s.Flush()
    End Sub

    Private Shared Sub EscreveTexto(ByVal s As Stream, ByVal Texto As String)
        Dim bytes As Byte() = Encoding.ASCII.GetBytes(Texto)
        s.Write(bytes, 0, bytes.Length)
        s.Flush()
    End Sub
End Class
