Imports NFe_GalbeVan

''' <summary>
''' These are plain lookups that need no fixture, so the class stays outside the Ambiente
''' collection.
''' </summary>
Public Class UrlSefazTests

    <Fact>
    Public Sub GetUrl_EscolheEnderecoPorAmbienteEUF()
        ' The address depends on both UF and environment: AM has separate production and
        ' homologation addresses. TO_SVRS in homologation gets the same address as RS's QR code in
        ' homologation. An environment value outside the enum, such as 3, gives an empty string,
        ' not an exception.
        Dim url As IUrlSefaz = New UrlSefaz()
        Assert.Equal("http://sistemas.sefaz.am.gov.br/nfceweb/consultarNFCe.jsp?", url.GetUrl(MyEnum.C_UF.AM, MyEnum.TP_Ambiente.Producao))
        Assert.Equal("http://homnfce.sefaz.am.gov.br/nfceweb/consultarNFCe.jsp?", url.GetUrl(MyEnum.C_UF.AM, MyEnum.TP_Ambiente.Homologacao))
        Assert.Equal("https://www.sefaz.rs.gov.br/NFCE/NFCE-COM.aspx?", url.GetUrl(MyEnum.C_UF.TO_SVRS, MyEnum.TP_Ambiente.Homologacao))
        Assert.Equal("https://appnfc.sefa.pa.gov.br/portal/view/consultas/nfce/nfceForm.seam?", url.GetUrl(MyEnum.C_UF.PA, MyEnum.TP_Ambiente.Producao))
        Assert.Equal("", url.GetUrl(MyEnum.C_UF.AM, CType(3, MyEnum.TP_Ambiente)))
    End Sub

    <Fact>
    Public Sub UrlSefazNFCe4G_ChaveQRCodeEBases()
        Dim url As IUrlSefazNFCe4G = New UrlSefazNFCe4G()
        ' The third argument picks the key-lookup address: 1 gives the base, 2 gives the base plus
        ' "/consulta", and any other value, such as 3, gives an empty string.
        Assert.Equal("http://www.dfe.ms.gov.br/nfce", url.GetUrlChave(MyEnum.C_UF.MS, MyEnum.TP_Ambiente.Producao, 1))
        Assert.Equal("http://www.dfe.ms.gov.br/nfce/consulta", url.GetUrlChave(MyEnum.C_UF.MS, MyEnum.TP_Ambiente.Producao, 2))
        Assert.Equal("", url.GetUrlChave(MyEnum.C_UF.MS, MyEnum.TP_Ambiente.Producao, 3))
        ' The v1 and v2 bases are chosen separately, each by UF and environment.
        Assert.Equal("http://homologacao.sefaz.mt.gov.br/nfce/consultanfce", url.GetUrlBaseV1(MyEnum.C_UF.MT, MyEnum.TP_Ambiente.Homologacao))
        Assert.Equal("http://www.sefaz.mt.gov.br/nfce/", url.GetUrlBaseV2(MyEnum.C_UF.MT, MyEnum.TP_Ambiente.Producao))
        Assert.Equal("https://www.sefaz.rs.gov.br/NFCE/NFCE-COM.aspx?", url.GetUrlQRCode(MyEnum.C_UF.RS, MyEnum.TP_Ambiente.Homologacao))
    End Sub

End Class
