Imports Ws_Eventos

''' <summary>
''' Shares the Ambiente fixture for its fresh folders.
''' </summary>
<Collection("Ambiente")>
Public Class ValidacaoXmlTests
    Private ReadOnly amb As Ambiente

    Public Sub New(ByVal amb As Ambiente)
        Me.amb = amb
    End Sub

    ''' <summary>
    ''' In this schema, evento must hold a single chNFe string element in the NFe namespace.
    ''' </summary>
    Private Const Esquema As String =
        "<xs:schema xmlns:xs='http://www.w3.org/2001/XMLSchema' targetNamespace='http://www.portalfiscal.inf.br/nfe' elementFormDefault='qualified'>" &
        "<xs:element name='evento'><xs:complexType><xs:sequence><xs:element name='chNFe' type='xs:string'/></xs:sequence></xs:complexType></xs:element></xs:schema>"

    <Fact>
    Public Sub ValidaXml_UsaOEsquemaDoTipoEEscreveOLog()
        Dim pasta As String = amb.NovaPasta()
        ' The CCe_NFe type reads this file name from the folder passed in.
        File.WriteAllText(Path.Combine(pasta, "CCe_v1.00.xsd"), Esquema)
        Dim valido As String = Path.Combine(pasta, "valido.xml")
        Dim invalido As String = Path.Combine(pasta, "invalido.xml")
        Dim log As String = Path.Combine(pasta, "log.txt")
        File.WriteAllText(valido, "<evento xmlns='http://www.portalfiscal.inf.br/nfe'><chNFe>1</chNFe></evento>")
        File.WriteAllText(invalido, "<evento xmlns='http://www.portalfiscal.inf.br/nfe'><xCorrecao>1</xCorrecao></evento>")
        Dim v As IValida = New ValidacaoXml()

        Assert.True(v.ValidaXml(valido, pasta & "\", log, TP_Validacao.CCe_NFe))
        ' Success is checked with Contains here, so the log may hold more than the success line.
        Assert.Contains("Arquivo Validado com Sucesso", File.ReadAllText(log))

        Assert.False(v.ValidaXml(invalido, pasta, log, TP_Validacao.CCe_NFe))
        Assert.Contains("Erro de Validação", File.ReadAllText(log))

        ' Proc_Evento wants procCCeNFe_v1.00.xsd, which is absent, so validation fails and the log
        ' names that file.
        Assert.False(v.ValidaXml(valido, pasta, log, TP_Validacao.Proc_Evento))
        Assert.Contains("procCCeNFe_v1.00.xsd", File.ReadAllText(log))
    End Sub

End Class
