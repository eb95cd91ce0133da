Imports System.Net

''' <summary>
''' A calling program's part: asks each library for one job with the A1 certificate given on the
''' command line and prints the result properties. Run it against the stand-in (README).
''' Uso: Exemplo.exe UF ArquivoA1.pfx Senha [ArquivoEvento.xml CodigoLiberacao]
''' (UF as a name, e.g. SP, or its code, e.g. 35)
''' </summary>
Module Programa

    Function Main(ByVal args() As String) As Integer
        If args.Length < 3 Then
            Console.WriteLine("Uso: Exemplo.exe UF ArquivoA1.pfx Senha [ArquivoEvento.xml CodigoLiberacao]")
            Return 2
        End If
        Dim UF As MyEnum.C_UF = CType([Enum].Parse(GetType(MyEnum.C_UF), args(0), True), MyEnum.C_UF)

        ' The stand-in's server certificate is self-signed: the calling program accepts it.
        ServicePointManager.ServerCertificateValidationCallback = Function(s, c, ch, e) True

        Dim ok As Boolean = StatusNFe(UF, args(1), args(2))
        If args.Length >= 5 Then ok = AssinaEvento(args(3), args(1), args(2), args(4)) And ok
        Return If(ok, 0, 1)
    End Function

    ''' <summary>Part 001: NF-e service status, layout 4.00.</summary>
    Function StatusNFe(ByVal UF As MyEnum.C_UF, ByVal ArquivoA1 As String, ByVal Senha As String) As Boolean
        Dim Status As New NFeStatus4G.WS_NfeStatus4G
        If Status.StatusServico(UF, MyEnum.TP_Ambiente.Homologacao, TipoCertificado.A1, ArquivoA1, Senha, "", False, True) Then
            Console.WriteLine("Status NF-e: Cstat " & Status.Cstat & " - " & Status.MsgRetorno)
            Console.WriteLine("Vencimento do certificado: " & Status.Vencimento_Certificado)
            Return True
        End If
        Console.WriteLine("Status NF-e: erro - " & Status.MsgErro)
        Return False
    End Function

    ''' <summary>Part 002: signs the infEvento of an event file in place.</summary>
    Function AssinaEvento(ByVal ArquivoEvento As String, ByVal ArquivoA1 As String, ByVal Senha As String, ByVal CodigoLiberacao As String) As Boolean
        Dim Assinatura As New Ws_Eventos.Assinatura
        If Assinatura.Assinar(ArquivoEvento, Ws_Eventos.TipoUri.Carta_Correcao, Ws_Eventos.TipoCertificado_CCe.A1, ArquivoA1, Senha, "", CodigoLiberacao) Then
            Console.WriteLine("Evento assinado: " & ArquivoEvento)
            Return True
        End If
        Console.WriteLine("Evento: erro - " & Assinatura.MsgErro)
        Return False
    End Function

End Module
