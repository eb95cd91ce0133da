''' <summary>
''' Retona URL do SEFAZ de NFC-e
''' Colocar Como referencia o assembly : mscorlib.dll
''' </summary>
''' <remarks></remarks>
<System.Runtime.InteropServices.ClassInterface(Runtime.InteropServices.ClassInterfaceType.None)> _
Public Class UrlSefazNFCe4G
    Implements IUrlSefazNFCe4G
    ''' <summary>
    ''' Builds the NFC-e lookup address for a UF and environment, branching on QR code version.
    ''' Version 1 returns the GetUrlBaseV1 page as it is. Version 2 takes the GetUrlBaseV2 folder,
    ''' which ends in a slash, and adds the page name. Any other version matches no Case and returns
    ''' an empty string.
    ''' </summary>
    Public Function GetUrlChave(UF As MyEnum.C_UF, Ambiente As MyEnum.TP_Ambiente, VersaoQrCode As Integer) As String Implements IUrlSefazNFCe4G.GetUrlChave
        Dim UrlBase As String = "" 'http://www.dfe.ms.gov.br/nfce/consulta?
        Select Case VersaoQrCode
            Case 1
                UrlBase = GetUrlBaseV1(UF, Ambiente)

            ' Example: for SP in production, the SP folder comes back and 'consulta' is added to
            ' it. For BA in homologation, GetUrlBaseV2 has already swapped in the BA homologation
            ' folder, and 'consulta' is added to that.
            Case 2
                UrlBase = GetUrlBaseV2(UF, Ambiente)
                ' The text is appended even when GetUrlBaseV2 returned an empty string. So
                ' SC_SVRS, which has no entry there, gets just 'consulta' rather than ''.
                UrlBase &= "consulta"
        End Select
        Return UrlBase
    End Function
    ''' <summary>
    ''' Retorna URL de consula por qr-code (parametro na URL) 
    ''' Exemplo: http://www.sefaznet.ac.gov.br/nfce/qrcode?p=
    ''' </summary>
    ''' <param name="UF"></param>
    ''' <param name="Ambiente"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetUrlQRCode(UF As MyEnum.C_UF, Ambiente As MyEnum.TP_Ambiente) As String Implements IUrlSefazNFCe4G.GetUrlQRCode
        ' Every non-empty address in this table ends in '?', so the caller can append the QR query
        ' parameters directly. A UF set to '' here, or one not listed, yields an empty string.
        Dim UrlBase As String = ""

        ' Only Producao and Homologacao are handled; any other TP_Ambiente value skips both blocks
        ' and returns ''.
        If Ambiente = MyEnum.TP_Ambiente.Producao Then
            ' These are separate If statements rather than ElseIf, so every one is evaluated. If
            ' two C_UF members shared a value, the later line would win.
            If UF = MyEnum.C_UF.AC_SVRS Then UrlBase = "http://www.sefaznet.ac.gov.br/nfce/qrcode?"
            If UF = MyEnum.C_UF.AL_SVRS Then UrlBase = "http://nfce.sefaz.al.gov.br/QRCode/consultarNFCe.jsp?"
            If UF = MyEnum.C_UF.AM Then UrlBase = "http://sistemas.sefaz.am.gov.br/nfceweb/consultarNFCe.jsp?"
            If UF = MyEnum.C_UF.AP_SVRS Then UrlBase = "https://www.sefaz.ap.gov.br/nfce/nfcep.php?"
            If UF = MyEnum.C_UF.BA Then UrlBase = "http://nfe.sefaz.ba.gov.br/servicos/nfce/modulos/geral/NFCEC_consulta_chave_acesso.aspx?"
            ' CE and ES give '' in production but have homologation addresses below, so for them
            ' the result depends on Ambiente. MG gives '' in both blocks.
            If UF = MyEnum.C_UF.CE Then UrlBase = "" ''Nao consta a URL
            If UF = MyEnum.C_UF.DF_SVRS Then UrlBase = "http://dec.fazenda.df.gov.br/ConsultarNFCe.aspx?"
            If UF = MyEnum.C_UF.ES Then UrlBase = "" ' indisponível "
            If UF = MyEnum.C_UF.GO Then UrlBase = "http://nfe.sefaz.go.gov.br/nfeweb/sites/nfce/danfeNFCe?"
            If UF = MyEnum.C_UF.MA_SVAN Then UrlBase = "http://www.nfce.sefaz.ma.gov.br/portal/consultarNFCe.jsp?"
            If UF = MyEnum.C_UF.MG Then UrlBase = "" ' indisponível "
            If UF = MyEnum.C_UF.MS Then UrlBase = "http://www.dfe.ms.gov.br/nfce/qrcode?"
            If UF = MyEnum.C_UF.MT Then UrlBase = "http://www.sefaz.mt.gov.br/nfce/consultanfce?"
            If UF = MyEnum.C_UF.PA Then UrlBase = "https://appnfc.sefa.pa.gov.br/portal/view/consultas/nfce/nfceForm.seam?"
            If UF = MyEnum.C_UF.PB_SVRS Then UrlBase = "http://www.receita.pb.gov.br/nfce?"
            If UF = MyEnum.C_UF.PE Then UrlBase = "http://nfce.sefaz.pe.gov.br/nfce-web/consultarNFCe?"
            If UF = MyEnum.C_UF.PI_SRVS Then UrlBase = "http://webas.sefaz.pi.gov.br/nfceweb/consultarNFCe.jsf?"
            If UF = MyEnum.C_UF.PR Then UrlBase = "http://www.fazenda.pr.gov.br/nfce/qrcode?"
            If UF = MyEnum.C_UF.RJ_SVRS Then UrlBase = "http://www4.fazenda.rj.gov.br/consultaNFCe/QRCode?"
            If UF = MyEnum.C_UF.RN_SVRS Then UrlBase = "http://nfce.set.rn.gov.br/consultarNFCe.aspx?"
            If UF = MyEnum.C_UF.RO_SVRS Then UrlBase = "http://www.nfce.sefin.ro.gov.br/consultanfce/consulta.jsp?"
            If UF = MyEnum.C_UF.RR_SVRS Then UrlBase = "https://www.sefaz.rr.gov.br/nfce/servlet/qrcode?"
            If UF = MyEnum.C_UF.RS Then UrlBase = "https://www.sefaz.rs.gov.br/NFCE/NFCE-COM.aspx?"
            ' SC_SVRS is '' in both environments.
            If UF = MyEnum.C_UF.SC_SVRS Then UrlBase = "" 'acessar um portal
            If UF = MyEnum.C_UF.SE_SVRS Then UrlBase = "http://www.nfce.se.gov.br/portal/consultarNFCe.jsp?"
            If UF = MyEnum.C_UF.SP Then UrlBase = "https://www.nfce.fazenda.sp.gov.br/qrcode?"
            If UF = MyEnum.C_UF.TO_SVRS Then UrlBase = "http://apps.sefaz.to.gov.br/portal-nfce/qrcodeNFCe?"
        ElseIf Ambiente = MyEnum.TP_Ambiente.Homologacao Then
            If UF = MyEnum.C_UF.AC_SVRS Then UrlBase = "http://www.hml.sefaznet.ac.gov.br/nfce/qrcode?"
            If UF = MyEnum.C_UF.AL_SVRS Then UrlBase = "http://nfce.sefaz.al.gov.br/QRCode/consultarNFCe.jsp?"
            If UF = MyEnum.C_UF.AM Then UrlBase = "http://homnfce.sefaz.am.gov.br/nfceweb/consultarNFCe.jsp?"
            If UF = MyEnum.C_UF.AP_SVRS Then UrlBase = "https://www.sefaz.ap.gov.br/nfcehml/nfce.php?"
            If UF = MyEnum.C_UF.BA Then UrlBase = "http://hnfe.sefaz.ba.gov.br/servicos/nfce/modulos/geral/NFCEC_consulta_chave_acesso.aspx?"
            If UF = MyEnum.C_UF.CE Then UrlBase = "http://nfceh.sefaz.ce.gov.br/pages/ShowNFCe.html?"
            If UF = MyEnum.C_UF.DF_SVRS Then UrlBase = "http://dec.fazenda.df.gov.br/ConsultarNFCe.aspx?"
            If UF = MyEnum.C_UF.ES Then UrlBase = "http://homologacao.sefaz.es.gov.br/ConsultaNFCe/qrcode.aspx?"
            If UF = MyEnum.C_UF.GO Then UrlBase = "http://homolog.sefaz.go.gov.br/nfeweb/sites/nfce/danfeNFCe?"
            If UF = MyEnum.C_UF.MA_SVAN Then UrlBase = "http://homologacao.sefaz.ma.gov.br/portal/consultarNFCe.jsp?"
            If UF = MyEnum.C_UF.MG Then UrlBase = "" ' indisponível "
            If UF = MyEnum.C_UF.MS Then UrlBase = "http://www.dfe.ms.gov.br/nfce/qrcode?"
            If UF = MyEnum.C_UF.MT Then UrlBase = "http://homologacao.sefaz.mt.gov.br/nfce/consultanfce?"
            If UF = MyEnum.C_UF.PA Then UrlBase = "https://appnfc.sefa.pa.gov.br/portal-homologacao/view/consultas/nfce/nfceForm.seam?"
            If UF = MyEnum.C_UF.PB_SVRS Then UrlBase = "http://www.receita.pb.gov.br/nfcehom?"
            If UF = MyEnum.C_UF.PE Then UrlBase = "http://nfcehomolog.sefaz.pe.gov.br/nfce-web/consultarNFCe?"
            If UF = MyEnum.C_UF.PI_SRVS Then UrlBase = "http://webas.sefaz.pi.gov.br/nfceweb-homologacao/consultarNFCe.jsf?"
            If UF = MyEnum.C_UF.PR Then UrlBase = "http://www.fazenda.pr.gov.br/nfce/qrcode?"
            If UF = MyEnum.C_UF.RJ_SVRS Then UrlBase = "http://www4.fazenda.rj.gov.br/consultaNFCe/QRCode?"
            If UF = MyEnum.C_UF.RN_SVRS Then UrlBase = "http://hom.nfce.set.rn.gov.br/consultarNFCe.aspx?"
            If UF = MyEnum.C_UF.RO_SVRS Then UrlBase = "http://www.nfce.sefin.ro.gov.br/consultanfce/consulta.jsp?" ' ESTA MJANDO O HASH DA CHAVE   d7AaTJWs4X6Iuhfa/AZ4I0E5SR8=
            'Resposta do SEFAZ
            'urlQRCode: http://www.nfce.sefin.ro.gov.br/consultanfce/consulta.jsp
            'urlConsulta: http://www.nfce.sefin.ro.gov.br/consultanfce/consulta.jsp
            If UF = MyEnum.C_UF.RR_SVRS Then UrlBase = "http://200.174.88.103:8080/nfce/servlet/qrcode?"
            If UF = MyEnum.C_UF.RS Then UrlBase = "https://www.sefaz.rs.gov.br/NFCE/NFCE-COM.aspx?"
            ' Kept explicit so SC_SVRS returns '' in homologation as well.
            If UF = MyEnum.C_UF.SC_SVRS Then UrlBase = ""
            If UF = MyEnum.C_UF.SE_SVRS Then UrlBase = "http://www.hom.nfe.se.gov.br/portal/consultarNFCe.jsp?"
            If UF = MyEnum.C_UF.SP Then UrlBase = "https://www.homologacao.nfce.fazenda.sp.gov.br/qrcode?"
            If UF = MyEnum.C_UF.TO_SVRS Then UrlBase = "http://apps.sefaz.to.gov.br/portal-nfce-homologacao/qrcodeNFCe?"
        End If

        ' The result is the last assignment made above, or the initial '' when nothing matched.
        Return UrlBase
    End Function
    ''' <summary>
    ''' Returns the version 1 consultation page. Production addresses are assigned first. In
    ''' homologation the second block then overwrites them, so the first block alone determines the
    ''' production result. The method is Private but still reachable through IUrlSefazNFCe4G,
    ''' because it implements that interface's member.
    ''' </summary>
    Private Function GetUrlBaseV1(UF As MyEnum.C_UF, Ambiente As MyEnum.TP_Ambiente) As String Implements IUrlSefazNFCe4G.GetUrlBaseV1
        Dim UrlBase As String = ""
        ' SC_SVRS has no line in either block, so it always gets ''.
        If UF = MyEnum.C_UF.AC_SVRS Then UrlBase = "http://www.sefaznet.ac.gov.br/nfce/consulta"
        If UF = MyEnum.C_UF.AL_SVRS Then UrlBase = "http://nfce.sefaz.al.gov.br/consultaNFCe.htm"
        If UF = MyEnum.C_UF.AP_SVRS Then UrlBase = "https://www.sefaz.ap.gov.br/sate/seg/SEGf_AcessarFuncao.jsp?cdFuncao=FIS_1261"
        If UF = MyEnum.C_UF.AM Then UrlBase = "http://sistemas.sefaz.am.gov.br/nfceweb/formConsulta.do"
        If UF = MyEnum.C_UF.BA Then UrlBase = "http://nfe.sefaz.ba.gov.br/servicos/nfce/default.aspx"
        If UF = MyEnum.C_UF.CE Then UrlBase = "" 'http://nfce.sefaz.ce.gov.br/pages/consultaNota.html
        If UF = MyEnum.C_UF.DF_SVRS Then UrlBase = "http://dec.fazenda.df.gov.br/NFCE/"
        If UF = MyEnum.C_UF.ES Then UrlBase = "http://app.sefaz.es.gov.br/ConsultaNFCe"
        If UF = MyEnum.C_UF.GO Then UrlBase = ""
        ' Unlike the others, the MA production value already holds a query string ending in '&'.
        ' Any text a caller appends continues that query.
        If UF = MyEnum.C_UF.MA_SVAN Then UrlBase = "http://www.nfce.sefaz.ma.gov.br/portal/consultaNFe.do?method=preFilterCupom&" ' http://www.nfce.sefaz.ma.gov.br/portal/consultaNFe.do
        If UF = MyEnum.C_UF.MG Then UrlBase = "" ' indisponível "
        If UF = MyEnum.C_UF.MS Then UrlBase = "http://www.dfe.ms.gov.br/nfce"
        If UF = MyEnum.C_UF.MT Then UrlBase = "http://www.sefaz.mt.gov.br/nfce/consultanfce"
        If UF = MyEnum.C_UF.PA Then UrlBase = "https://appnfc.sefa.pa.gov.br/portal/view/consultas/nfce/consultanfce.seam"
        If UF = MyEnum.C_UF.PB_SVRS Then UrlBase = "http://www.receita.pb.gov.br/nfce"
        If UF = MyEnum.C_UF.PE Then UrlBase = "" 'http://nfce.sefaz.pe.gov.br/nfce-web/consultarNFCe
        If UF = MyEnum.C_UF.PI_SRVS Then UrlBase = "http://webas.sefaz.pi.gov.br/nfceweb/consultarNFCe.jsf"
        ' PR's version 1 value is only the site root, the same in both environments.
        If UF = MyEnum.C_UF.PR Then UrlBase = "http://www.fazenda.pr.gov.br"
        If UF = MyEnum.C_UF.RJ_SVRS Then UrlBase = "http://www.nfce.fazenda.rj.gov.br/consulta"
        If UF = MyEnum.C_UF.RN_SVRS Then UrlBase = "http://nfce.set.rn.gov.br/consultarNFCe.aspx" ' Host: nfce.set.rn.gov.br, na SEFAZ não fica dando esta informação
        If UF = MyEnum.C_UF.RO_SVRS Then UrlBase = "https://www.sefaz.rr.gov.br/nfce/servlet/wp_consulta_nfce"
        If UF = MyEnum.C_UF.RR_SVRS Then UrlBase = "http://www.sefaz.rr.gov.br/nfce/"
        If UF = MyEnum.C_UF.RS Then UrlBase = "https://www.sefaz.rs.gov.br/NFCE/NFCE-COM.aspx"
        If UF = MyEnum.C_UF.SE_SVRS Then UrlBase = "http://www.nfce.se.gov.br/portal/portalNoticias.jsp"
        If UF = MyEnum.C_UF.SP Then UrlBase = "https://www.nfce.fazenda.sp.gov.br/NFCeConsultaPublica"
        If UF = MyEnum.C_UF.TO_SVRS Then UrlBase = "http://apps.sefaz.to.gov.br/portal-nfce/consultarNFCe.jsf"

        ' Every UF assigned in the first block is assigned again here, so in homologation no
        ' production value from above survives.
        If Ambiente = MyEnum.TP_Ambiente.Homologacao Then
            If UF = MyEnum.C_UF.AC_SVRS Then UrlBase = "http://hml.sefaznet.ac.gov.br/nfce/consulta"
            If UF = MyEnum.C_UF.AL_SVRS Then UrlBase = "http://nfce.sefaz.al.gov.br/consultaNFCe.htm"
            If UF = MyEnum.C_UF.AP_SVRS Then UrlBase = "https://www.sefaz.ap.gov.br/sate1/seg/SEGf_AcessarFuncao.jsp?cdFuncao=FIS_1261"
            If UF = MyEnum.C_UF.AM Then UrlBase = "http://homnfce.sefaz.am.gov.br/nfceweb/formConsulta.do" 'Navegador redireciona para: http://homnfce.sefaz.am.gov.br/nfceweb
            If UF = MyEnum.C_UF.BA Then UrlBase = "http://hnfe.sefaz.ba.gov.br/servicos/nfce/default.aspx" ' O codigo-fonte da pagina é apenas redirecinamento
            ' CE is '' in production but has a page in homologation.
            If UF = MyEnum.C_UF.CE Then UrlBase = "http://nfceh.sefaz.ce.gov.br/pages/consultaNota.jsf"
            If UF = MyEnum.C_UF.DF_SVRS Then UrlBase = "http://dec.fazenda.df.gov.br/NFCE/"
            If UF = MyEnum.C_UF.ES Then UrlBase = "http://homologacao.sefaz.es.gov.br/ConsultaNFCe" ' Como nao tem chave teste o site é o mesmo da produção
            ' GO, MG and PE give '' in both environments, so GetUrlChave returns an empty string
            ' for them with version 1.
            If UF = MyEnum.C_UF.GO Then UrlBase = "" ''ambiente SEFAZ-GO indisponível;"
            If UF = MyEnum.C_UF.MA_SVAN Then UrlBase = "http://www.hom.nfce.sefaz.ma.gov.br/portal/consultarNFCe.jsp"
            If UF = MyEnum.C_UF.MG Then UrlBase = "" '"ambiente SEFAZ-MG indisponível;"
            If UF = MyEnum.C_UF.MT Then UrlBase = "http://homologacao.sefaz.mt.gov.br/nfce/consultanfce"
            If UF = MyEnum.C_UF.MS Then UrlBase = "http://www.dfe.ms.gov.br/nfce"
            If UF = MyEnum.C_UF.PA Then UrlBase = "https://appnfc.sefa.pa.gov.br/portal-homologacao/view/consultas/nfce/consultanfce.seam"
            If UF = MyEnum.C_UF.PB_SVRS Then UrlBase = "http://www.receita.pb.gov.br/nfcehom"
            If UF = MyEnum.C_UF.PR Then UrlBase = "http://www.fazenda.pr.gov.br"
            If UF = MyEnum.C_UF.PE Then UrlBase = "" 'ambiente SEFAZ-PE indisponível;"
            If UF = MyEnum.C_UF.PI_SRVS Then UrlBase = "http://webas.sefaz.pi.gov.br/nfceweb-homologacao/consultarNFCe.jsf"
            If UF = MyEnum.C_UF.RJ_SVRS Then UrlBase = "http://www.nfce.fazenda.rj.gov.br/consulta"
            If UF = MyEnum.C_UF.RN_SVRS Then UrlBase = "http://nfce.set.rn.gov.br/consultarNFCe.aspx"
            ' RO's homologation value is a bare host with no page path, unlike its production
            ' value.
            If UF = MyEnum.C_UF.RO_SVRS Then UrlBase = "http://www.nfce.sefin.ro.gov.br"
            If UF = MyEnum.C_UF.RR_SVRS Then UrlBase = "http://200.174.88.103:8080/nfce/servlet/wp_consulta_nfce"
            If UF = MyEnum.C_UF.RS Then UrlBase = "https://www.sefaz.rs.gov.br/NFCE/NFCE-COM.aspx"
            If UF = MyEnum.C_UF.SE_SVRS Then UrlBase = "http://www.hom.nfe.se.gov.br/portal/portalNoticias.jsp"
            If UF = MyEnum.C_UF.SP Then UrlBase = "https://www.homologacao.nfce.fazenda.sp.gov.br/NFCeConsultaPublica"
            If UF = MyEnum.C_UF.TO_SVRS Then UrlBase = "http://apps.sefaz.to.gov.br/portal-nfce-homologacao/consultarNFCe.jsf"


        End If


        ' Returns '' when neither block set the UF.
        Return UrlBase
    End Function
    ''' <summary>
    ''' Returns the version 2 folder, which GetUrlChave completes with the page name. Unlike
    ''' GetUrlBaseV1, only BA, PB_SVRS and SP get a separate homologation value. Every other UF
    ''' keeps its production folder in both environments.
    ''' </summary>
    Private Function GetUrlBaseV2(UF As MyEnum.C_UF, Ambiente As MyEnum.TP_Ambiente) As String Implements IUrlSefazNFCe4G.GetUrlBaseV2
        Dim UrlBase As String = ""
        If UF = MyEnum.C_UF.AC_SVRS Then UrlBase = "http://www.sefaznet.ac.gov.br/nfce/"
        If UF = MyEnum.C_UF.AL_SVRS Then UrlBase = "http://www.sefaz.al.gov.br/nfce/"
        If UF = MyEnum.C_UF.AP_SVRS Then UrlBase = "http://www.sefaz.ap.gov.br/nfce/"
        If UF = MyEnum.C_UF.BA Then UrlBase = "http://www.sefaz.ba.gov.br/nfce/"
        If UF = MyEnum.C_UF.CE Then UrlBase = "http://www.sefaz.ce.gov.br/nfce/"
        If UF = MyEnum.C_UF.DF_SVRS Then UrlBase = "http://www.fazenda.df.gov.br/nfce/"
        If UF = MyEnum.C_UF.ES Then UrlBase = "http://www.sefaz.es.gov.br/nfce/"
        If UF = MyEnum.C_UF.GO Then UrlBase = "http://www.sefaz.go.gov.br/nfce/"
        If UF = MyEnum.C_UF.MA_SVAN Then UrlBase = "http://www.sefaz.ma.gov.br/nfce/"
        If UF = MyEnum.C_UF.MG Then UrlBase = "http://www.fazenda.mg.gov.br/nfce/"
        If UF = MyEnum.C_UF.MS Then UrlBase = "http://www.dfe.ms.gov.br/nfce/"
        If UF = MyEnum.C_UF.MT Then UrlBase = "http://www.sefaz.mt.gov.br/nfce/"
        If UF = MyEnum.C_UF.PA Then UrlBase = "http://www.sefa.pa.gov.br/nfce/"
        If UF = MyEnum.C_UF.PB_SVRS Then UrlBase = "http://www.receita.pb.gov.br/nfce/"
        If UF = MyEnum.C_UF.PE Then UrlBase = "http://www.sefaz.pe.gov.br/nfce/"
        If UF = MyEnum.C_UF.PI_SRVS Then UrlBase = "http://www.sefaz.pi.gov.br/nfce/"
        If UF = MyEnum.C_UF.PR Then UrlBase = "http://www.fazenda.pr.gov.br/nfce/"
        If UF = MyEnum.C_UF.RJ_SVRS Then UrlBase = "http://www.fazenda.rj.gov.br/nfce/"
        If UF = MyEnum.C_UF.RN_SVRS Then UrlBase = "http://www.set.rn.gov.br/nfce/"
        If UF = MyEnum.C_UF.RO_SVRS Then UrlBase = "http://www.sefin.ro.gov.br/nfce/"
        If UF = MyEnum.C_UF.RR_SVRS Then UrlBase = "http://www.sefaz.rr.gov.br/nfce/"
        If UF = MyEnum.C_UF.RS Then UrlBase = "http://www.sefaz.rs.gov.br/nfce/"
        If UF = MyEnum.C_UF.SE_SVRS Then UrlBase = "http://www.sefaz.se.gov.br/nfce/"
        ' SP's value is the site root rather than an nfce folder, and it uses https. After
        ' 'consulta' is added, its path has a different shape from the other UFs.
        If UF = MyEnum.C_UF.SP Then UrlBase = "https://www.nfce.fazenda.sp.gov.br/"
        If UF = MyEnum.C_UF.TO_SVRS Then UrlBase = "http://www.sefaz.to.gov.br/nfce/"
        ' AM sits after the others but is an independent test like the rest, so the line order
        ' only matters if two members share a value.
        If UF = MyEnum.C_UF.AM Then UrlBase = "http://www.sefaz.am.gov.br/nfce/"
        'SEGMENTAÇÃO DA HOMOLOGAÇÃO
        If Ambiente = MyEnum.TP_Ambiente.Homologacao Then
            ' Overrides BA's production folder only in homologation. Example: BA, Homologacao,
            ' version 2 gives this folder followed by 'consulta'.
            If UF = MyEnum.C_UF.BA Then UrlBase = "http://hinternet.sefaz.ba.gov.br/nfce/"
            ' PB_SVRS's homologation value is the site root with no nfce folder, so the final
            ' address is the root plus 'consulta'.
            If UF = MyEnum.C_UF.PB_SVRS Then UrlBase = "http://www.receita.pb.gov.br/"
            ' SP's homologation root keeps the same shape as its production root, so GetUrlChave
            ' builds both in the same way.
            If UF = MyEnum.C_UF.SP Then UrlBase = "https://www.homologacao.nfce.fazenda.sp.gov.br/"
        End If
        ' In production the value from the first block is returned unchanged.
        Return UrlBase
    End Function

End Class
