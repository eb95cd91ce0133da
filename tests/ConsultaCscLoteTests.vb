Imports NFe_GalbeVan

''' <summary>
''' xUnit hands every class in the Ambiente collection the same Ambiente through its constructor,
''' and runs the tests of that collection one at a time rather than in parallel.
''' </summary>
<Collection("Ambiente")>
Public Class ConsultaCscLoteTests
    Private ReadOnly Amb As Ambiente

    Public Sub New(ByVal Amb As Ambiente)
        Me.Amb = Amb
    End Sub

    <Fact>
    Public Sub ConsultarCSC_DevolveOCscDaRaizDoCnpj()
        Dim ws As New WS_NFCeConsultaCSC
        ' The certificate path and password come from the shared Ambiente; the empty argument is
        ' the slot that A3 calls fill with the certificate subject.
        Assert.True(ws.ConsultarCSC(MyEnum.C_UF.AM, MyEnum.TP_Ambiente.Homologacao, TipoCertificado.A1, Amb.CertificadoA1, Ambiente.SenhaA1, "", "11222333000181"), ws.MsgErro)
        Assert.Equal("150", ws.Cstat)
        Assert.Equal("2", ws.strAmbiente)
        Assert.StartsWith("<admCscNFCe versao=""1.00"" xmlns=""http://www.portalfiscal.inf.br/nfe""><tpAmb>2</tpAmb><indOp>1</indOp><cStat>150</cStat>", ws.MsgRetorno)
        Assert.Matches("<dadosCsc><idCsc>\d{6}</idCsc><codigoCsc>[0-9A-F]{36}</codigoCsc></dadosCsc>", ws.MsgRetorno)
    End Sub

    <Fact>
    Public Sub ConsultaLote1G_DevolveOLoteProcessadoDoRecibo()
        Dim ws As New WS_NfeConsulta_Lote
        Assert.True(ws.Consulta(MyEnum.C_UF.BA, "291000012345678", MyEnum.TP_Ambiente.Homologacao, TipoCertificado.A1, Amb.CertificadoA1, Ambiente.SenhaA1, "", False), ws.MsgErro)
        Assert.Equal("104", ws.Cstat)
        Assert.Equal("2", ws.strAmbiente)
        Assert.StartsWith("<retConsReciNFe versao=""1.10"" xmlns=""http://www.portalfiscal.inf.br/nfe""><tpAmb>2</tpAmb>", ws.MsgRetorno)
        Assert.Contains("<nRec>291000012345678</nRec>", ws.MsgRetorno)
        ' The key must share the receipt's first two digits: 291000012345678 starts with 29, so
        ' chNFe is 29 plus 42 digits, 44 in all.
        Assert.Matches("<protNFe versao=""1.10""><infProt Id=""ID\d{15}""><tpAmb>2</tpAmb>.*<chNFe>29\d{42}</chNFe>.*<cStat>100</cStat>", ws.MsgRetorno)
    End Sub
End Class
