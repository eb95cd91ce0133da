' SefazStandIn (see Servidor.vb): the reply messages of the SEFAZ stand-in. Each is computed from
' the request (its versao, tpAmb, cUF and identifying fields) with the status the service's rules
' give; the taxpayer registry is read from Cadastro.txt beside the stand-in. Messages that only
' licensed calls send get no reply (Nothing).
Imports System.IO
Imports System.Security.Cryptography
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Xml

''' <summary>
''' Unlike the real SEFAZ services, which answer from their own records, Responde never looks
''' anything up except the Cadastro.txt registry; every other reply is built only from the fields of
''' the request.
''' </summary>
Friend Module Respostas
    Private Const NsNFe As String = "http://www.portalfiscal.inf.br/nfe"
    Private Const VerAplic As String = "SefazStandIn_1.00"
    Private ReadOnly Ufs As String() = {"RO11", "AC12", "AM13", "RR14", "PA15", "AP16", "TO17", "MA21", "PI22", "CE23", "RN24", "PB25", "PE26", "AL27", "SE28", "BA29", "MG31", "ES32", "RJ33", "SP35", "PR41", "SC42", "RS43", "MS50", "MT51", "GO52", "DF53"}

    Public Function Responde(ByVal Msg As XmlElement) As String
        Dim versao As String = Msg.GetAttribute("versao")
        Dim tpAmb As String = Valor(Msg, "tpAmb")
        Select Case Msg.LocalName
            Case "consStatServ"
                ' This stub always answers cStat 107, while the real services can also report the
                ' service as paralysed (108 or 109).
                Return Raiz("retConsStatServ", versao, Tag("tpAmb", tpAmb) & Tag("verAplic", VerAplic) & Tag("cStat", "107") & Tag("xMotivo", "Servico em Operacao") &
                            Tag("cUF", Valor(Msg, "cUF")) & Tag("dhRecbto", Agora()) & Tag("tMed", "1"))
            Case "consSitNFe"
                Dim chave As String = Valor(Msg, "chNFe")
                Dim conteudo As String = Tag("tpAmb", tpAmb) & Tag("verAplic", VerAplic)
                ' Any 44-digit key with a correct check digit is reported as authorised here,
                ' while the real service answers from the NF-e it holds under that key.
                If ChaveValida(chave) Then
                    conteudo &= Tag("cStat", "100") & Tag("xMotivo", "Autorizado o uso da NF-e")
                Else
                    conteudo &= Tag("cStat", "236") & Tag("xMotivo", "Rejeicao: Chave de Acesso com digito verificador invalido")
                End If
                conteudo &= Tag("cUF", Strings.Left(chave, 2)) & Tag("dhRecbto", Agora()) & Tag("chNFe", chave)
                If ChaveValida(chave) Then conteudo &= ProtNFe(versao, tpAmb, chave)
                Return Raiz("retConsSitNFe", versao, conteudo)
            Case "consReciNFe"
                Dim recibo As String = Valor(Msg, "nRec")
                Dim conteudo As String = Tag("tpAmb", tpAmb) & Tag("verAplic", VerAplic) & Tag("nRec", recibo)
                If Regex.IsMatch(recibo, "^\d{15}$") Then
                    ' The receipt begins with the cUF; the batch's one NF-e gets a key made from it.
                    Dim chave As String = recibo.Substring(0, 2) & Agora().Substring(2, 2) & Agora().Substring(5, 2) & "0" & recibo.Substring(2) & "55001" & Strings.Right(recibo, 9) & "1" & Strings.Right(recibo, 8)
                    chave &= DigitoChave(chave)
                    conteudo &= Tag("cStat", "104") & Tag("xMotivo", "Lote processado") & Tag("cUF", recibo.Substring(0, 2)) & Tag("dhRecbto", Agora()) & ProtNFe(versao, tpAmb, chave)
                Else
                    conteudo &= Tag("cStat", "225") & Tag("xMotivo", "Rejeicao: Falha no Schema XML") & Tag("cUF", Strings.Left(recibo, 2)) & Tag("dhRecbto", Agora())
                End If
                Return Raiz("retConsReciNFe", versao, conteudo)
            Case "ConsCad", "consCad"
                Return ConsultaCadastro(Msg, versao)
            Case "admCscNFCe"
                ' Only indOp 1 (query) gets a reply here, while the real admCscNFCe also takes
                ' indOp 2 and 3.
                If Valor(Msg, "indOp") <> "1" Then Return Nothing
                Dim hash As Byte() = Resumo("CSC" & Valor(Msg, "raizCNPJ"))
                Dim csc As String = BitConverter.ToString(hash).Replace("-", "").Substring(0, 36)
                Return Raiz("retAdmCscNFCe", versao, Tag("tpAmb", tpAmb) & Tag("indOp", "1") & Tag("cStat", "150") & Tag("xMotivo", "Consulta CSC realizada") &
                            "<dadosCsc>" & Tag("idCsc", (hash(0) Mod 9 + 1).ToString("000000")) & Tag("codigoCsc", csc) & "</dadosCsc>")
        End Select
        Return Nothing
    End Function

    ''' <summary>retConsCad: the taxpayer of the UF with the CNPJ, CPF or IE sent, from Cadastro.txt.</summary>
    Private Function ConsultaCadastro(ByVal Msg As XmlElement, ByVal Versao As String) As String
        Dim uf As String = Valor(Msg, "UF")
        Dim tipoDoc As String = "CNPJ"
        If Valor(Msg, "CPF") <> "" Then tipoDoc = "CPF"
        If Valor(Msg, "IE") <> "" Then tipoDoc = "IE"
        Dim doc As String = Valor(Msg, tipoDoc)

        Dim arquivo As String = Path.Combine(Path.GetDirectoryName(New Uri(GetType(Respostas).Assembly.CodeBase).LocalPath), "Cadastro.txt")
        Dim linhas As String() = File.ReadAllLines(arquivo, Encoding.UTF8)
        Dim colunas As String() = linhas(0).Split(ControlChars.Tab)
        Dim infCad As String = Nothing
        For Each linha As String In linhas.Skip(1)
            Dim valores As String() = linha.Split(ControlChars.Tab)
            If valores(Array.IndexOf(colunas, "UF")) <> uf OrElse valores(Array.IndexOf(colunas, tipoDoc)) <> doc Then Continue For
            infCad = "<infCad>"
            For i As Integer = 0 To colunas.Length - 1
                If colunas(i) = "xLgr" Then infCad &= "<ender>"
                If valores(i) <> "" Then infCad &= Tag(colunas(i), valores(i))
            Next
            infCad &= "</ender></infCad>"
            Exit For
        Next

        Dim conteudo As String = Tag("verAplic", VerAplic)
        If infCad IsNot Nothing Then
            conteudo &= Tag("cStat", "111") & Tag("xMotivo", "Consulta cadastro com uma ocorrencia")
        ElseIf tipoDoc = "CNPJ" Then
            conteudo &= Tag("cStat", "259") & Tag("xMotivo", "Rejeicao: CNPJ da consulta nao cadastrado como contribuinte na UF")
        ElseIf tipoDoc = "IE" Then
            conteudo &= Tag("cStat", "261") & Tag("xMotivo", "Rejeicao: IE da consulta nao cadastrada como contribuinte na UF")
        Else
            conteudo &= Tag("cStat", "264") & Tag("xMotivo", "Rejeicao: CPF da consulta nao cadastrado como contribuinte na UF")
        End If
        Dim cUF As String = ""
        For Each u As String In Ufs
            If u.StartsWith(uf) Then cUF = u.Substring(2)
        Next
        conteudo &= Tag("UF", uf) & Tag(tipoDoc, doc) & Tag("dhCons", Agora()) & Tag("cUF", cUF) & infCad
        Return Raiz("retConsCad", Versao, "<infCons>" & conteudo & "</infCons>")
    End Function

    ''' <summary>The authorisation protocol of an NF-e key.</summary>
    Private Function ProtNFe(ByVal Versao As String, ByVal TpAmb As String, ByVal Chave As String) As String
        Dim nProt As String = "1" & Chave.Substring(0, 2) & Agora().Substring(2, 2) & Strings.Right(Chave, 10)
        Return "<protNFe versao=""" & Versao & """><infProt Id=""ID" & nProt & """>" & Tag("tpAmb", TpAmb) & Tag("verAplic", VerAplic) & Tag("chNFe", Chave) &
               Tag("dhRecbto", Agora()) & Tag("nProt", nProt) & Tag("digVal", Convert.ToBase64String(Resumo(Chave))) & Tag("cStat", "100") &
               Tag("xMotivo", "Autorizado o uso da NF-e") & "</infProt></protNFe>"
    End Function

    ''' <summary>44 digits whose last is the modulo-11 check digit of the other 43.</summary>
    Private Function ChaveValida(ByVal Chave As String) As Boolean
        Return Regex.IsMatch(Chave, "^\d{44}$") AndAlso DigitoChave(Chave.Substring(0, 43)) = Chave.Substring(43)
    End Function

    Private Function DigitoChave(ByVal Chave43 As String) As String
        Dim soma As Integer = 0
        Dim peso As Integer = 2
        For i As Integer = Chave43.Length - 1 To 0 Step -1
            soma += (AscW(Chave43(i)) - 48) * peso
            peso = If(peso = 9, 2, peso + 1)
        Next
        Dim dv As Integer = 11 - soma Mod 11
        Return If(dv >= 10, "0", dv.ToString())
    End Function

    Private Function Valor(ByVal Msg As XmlElement, ByVal Nome As String) As String
        Dim nos As XmlNodeList = Msg.GetElementsByTagName(Nome, NsNFe)
        Return If(nos.Count = 0, "", nos(0).InnerText.Trim())
    End Function

    ''' <summary>Now in Brasilia time, with the UTC offset.</summary>
    Private Function Agora() As String
        Return DateTimeOffset.UtcNow.ToOffset(TimeSpan.FromHours(-3)).ToString("yyyy-MM-ddTHH:mm:sszzz")
    End Function

    Private Function Resumo(ByVal Texto As String) As Byte()
        Using sha As SHA1 = SHA1.Create()
            Return sha.ComputeHash(Encoding.UTF8.GetBytes(Texto))
        End Using
    End Function

    Private Function Tag(ByVal Nome As String, ByVal Conteudo As String) As String
        Return "<" & Nome & ">" & Security.SecurityElement.Escape(Conteudo) & "</" & Nome & ">"
    End Function

    Private Function Raiz(ByVal Nome As String, ByVal Versao As String, ByVal Conteudo As String) As String
        Return "<" & Nome & " versao=""" & Versao & """ xmlns=""" & NsNFe & """>" & Conteudo & "</" & Nome & ">"
    End Function
End Module
