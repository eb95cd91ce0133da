''' <summary>
''' With no automatic class interface, COM clients reach this class only through IUrlSefaz.
''' </summary>
<Runtime.InteropServices.ClassInterface(Runtime.InteropServices.ClassInterfaceType.None)>
Public Class UrlSefaz
    Implements IUrlSefaz

    ''' <summary>
    ''' Maps a state and environment to the public NFC-e lookup address. Any state without a branch,
    ''' or an Ambiente other than Producao or Homologacao, gets the empty string set below. Each
    ''' test is a separate If, but UF holds one value, so at most one branch fires per block.
    ''' </summary>
    Public Function GetUrl(ByVal UF As MyEnum.C_UF, ByVal Ambiente As MyEnum.TP_Ambiente) As String Implements IUrlSefaz.GetUrl
        ' This empty value is what callers receive when no branch matches.
        Dim Url As String = ""
        Dim UrlDefault As String = ""

        ' Production and test addresses are kept in two parallel blocks. A new state must be added
        ' to both, or one environment returns an empty string for it.
        If (Ambiente = MyEnum.TP_Ambiente.Producao) Then

            'Para consulta de CSC
            If UF = MyEnum.C_UF.AM Then
                Url = "http://sistemas.sefaz.am.gov.br/nfceweb/consultarNFCe.jsp?"
            End If


            '(CE) cede a tarefa de caculo do dígito ao aplicativo desenvolvido e certifica o HASH gerado em seu sistema de autorização
            'A lista de CSC é colocada no Portal da SEFAZ. 5 minutos depois da alteração estar disponível a validação no sistema de autorização
            'A cada inclusão ou alteração de um código CSC na base de dados da Sefaz CE, será gerado um novo HASH para cada CSC cadastrado.
            If UF = MyEnum.C_UF.CE Then
                Url = "http://fake.url.sefaz.ce.gov.br/?"
            End If


            If UF = MyEnum.C_UF.GO Then
                Url = "http://nfe.sefaz.go.gov.br/nfeweb/sites/nfce/danfeNFCe"
            End If

            ' - https://www2.fazenda.mg.gov.br/sol/ajuda/nfce.xhtml 
            'Siga as instruções gerais detalhadas no documento de Instruções para Emissão, Inutilização e Cancelamento da Nota Fiscal ao Consumidor Eletrônica - NFC-e .
            'A diferença em relação às demais UFs é que o hash utilizado será fornecido pela SEF-MG, associado ao CSC.
            If UF = MyEnum.C_UF.MG Then
                Url = "http://fake.url.sef.mg.gov.br/nfce/qrcode?"
            End If


            If UF = MyEnum.C_UF.MS Then
                Url = "http://www.dfe.ms.gov.br/nfce/qrcode?"
            End If

            If UF = MyEnum.C_UF.MT Then
                Url = "http://www.sefaz.mt.gov.br/nfce/consultanfce?"
            End If

            If UF = MyEnum.C_UF.PR Then
                Url = "http://www.dfeportal.fazenda.pr.gov.br/dfe-portal/rest/servico/consultaNFCe?"
            End If

            '(GO, MG, MS, MT e PR) Neste caso, o hash é fornecido pela SEFAZ. O contribuinte, ao cadastrar novos CSC em seu aplicativo, 
            ' deve informar à Sefaz (através dos sites oficiais). A partir da data de efetivação do CSC (mínimo 24h das 00:00 do 
            ' dia seguinte), o mesmo deve ser informado na tag cHashQRCode. Este hash é calculado com base no n° da chave de acesso + CSC, 
            ' ou seja, para cada CSC cadastrado, um hash será gerado.


            If UF = MyEnum.C_UF.RS Then
                Url = "https://www.sefaz.rs.gov.br/NFCE/NFCE-COM.aspx?"
            End If

            If UF = MyEnum.C_UF.SP Then
                Url = "https://www.nfce.fazenda.sp.gov.br/NFCeConsultaPublica/Paginas/ConsultaQRCode.aspx?"
            End If


            'Para consulta do QRCode Somente 
            UrlDefault = "https://www.sefaz.rs.gov.br/NFCE/NFCE-COM.aspx?"

            '(RS e SP) Será utilizado para compor a informação quando necessário, um código hash que não varia com o conteúdo do 
            'QR-Code, garantindo assim, que se um CPF ou CNPJ for colocado incorretamente, o comprador não vai achar ser um 
            ' outro CPF ou CNPJ (cadastrado indevidamente). A composição é com base no n° da chave de acesso + CSC, mas, neste caso, 
            ' o CSC tem que ser atribuído pelas áreas de informática das UFs responsáveis (possivelmente atribuições individuais, 
            ' já que esta informação não será cadastrada no portal da SEFAZ). Devido a essa particularidade, o contribuinte que utilizar esta opção 
            ' deve entrar em contato com as áreas de informática das UFs.

            If UF = MyEnum.C_UF.AC_SVRS Then
                Url = "http://www.sefaznet.ac.gov.br/nfce/qrcode?"
            End If
            If UF = MyEnum.C_UF.AL_SVRS Then
                Url = UrlDefault
            End If
            If UF = MyEnum.C_UF.AP_SVRS Then
                Url = UrlDefault
            End If
            If UF = MyEnum.C_UF.BA Then
                Url = "http://nfe.sefaz.ba.gov.br/servicos/nfce/modulos/geral/NFCEC_consulta_chave_acesso.aspx?"
            End If
            If UF = MyEnum.C_UF.DF_SVRS Then
                Url = "http://dec.fazenda.df.gov.br/ConsultarNFCe.aspx?"
            End If
            If UF = MyEnum.C_UF.ES Then
                Url = UrlDefault
            End If
            If UF = MyEnum.C_UF.MA_SVAN Then
                Url = "http://www.nfce.sefaz.ma.gov.br/portal/consultarNFCe.jsp?"
            End If
            If UF = MyEnum.C_UF.PA Then
                Url = "https://appnfc.sefa.pa.gov.br/portal/view/consultas/nfce/nfceForm.seam?"
            End If
            If UF = MyEnum.C_UF.PB_SVRS Then
                ' This address already carries the cdFuncao parameter, so it ends in "&" instead
                ' of "?". Further parameters can then be appended the same way as for the other
                ' states.
                Url = "https://www5.receita.pb.gov.br/atf/seg/SEGf_AcessarFuncao.jsp?cdFuncao=FIS_1410&"
            End If
            If UF = MyEnum.C_UF.PE Then
                Url = UrlDefault
            End If
            If UF = MyEnum.C_UF.PI_SRVS Then
                Url = "http://webas.sefaz.pi.gov.br/nfceweb/consultarNFCe.jsf?"
            End If
            If UF = MyEnum.C_UF.RJ_SVRS Then
                Url = "http://www4.fazenda.rj.gov.br/consultaNFCe/QRCode?"
            End If
            If UF = MyEnum.C_UF.RN_SVRS Then
                Url = UrlDefault
            End If
            If UF = MyEnum.C_UF.RO_SVRS Then
                Url = "http://www.nfce.sefin.ro.gov.br/consultanfce/consulta.jsp?"
            End If
            If UF = MyEnum.C_UF.RR_SVRS Then
                Url = UrlDefault
            End If
            If UF = MyEnum.C_UF.SC_SVRS Then
                Url = UrlDefault
            End If
            If UF = MyEnum.C_UF.SE_SVRS Then
                Url = UrlDefault
            End If
            If UF = MyEnum.C_UF.TO_SVRS Then
                Url = UrlDefault
            End If
        ElseIf Ambiente = MyEnum.TP_Ambiente.Homologacao Then

            'Para consulta de CSC
            If UF = MyEnum.C_UF.AM Then
                Url = "http://homnfce.sefaz.am.gov.br/nfceweb/consultarNFCe.jsp?"
            End If


            'Sem modificação desde 25/11/2016
            If UF = MyEnum.C_UF.CE Then
                Url = "http://fake.url.sefaz.ce.gov.br/nfce/qrcode?"
            End If


            If UF = MyEnum.C_UF.GO Then
                Url = "http://homolog.sefaz.go.gov.br/nfeweb/jsp/ConsultaDANFENFCe.jsf?"
            End If

            'Sem modificação desde 25/11/2016
            If UF = MyEnum.C_UF.MG Then
                Url = "http://fake.url.homologacao.hom.nfce.fazenda.sp.gov.br/NFCeQrCode?"
            End If

            If UF = MyEnum.C_UF.MS Then
                ' MS, PR, RS, BA, DF, PI and RO use the same address here as in production. When
                ' one of these changes, check whether the other block needs the same change.
                Url = "http://www.dfe.ms.gov.br/nfce/qrcode?"
            End If

            If UF = MyEnum.C_UF.MT Then
                Url = "http://homologacao.sefaz.mt.gov.br/nfce/consultanfce?"
            End If

            If UF = MyEnum.C_UF.PR Then
                Url = "http://www.dfeportal.fazenda.pr.gov.br/dfe-portal/rest/servico/consultaNFCe?"
            End If

            If UF = MyEnum.C_UF.RS Then
                Url = "https://www.sefaz.rs.gov.br/NFCE/NFCE-COM.aspx?"
            End If

            If UF = MyEnum.C_UF.SP Then
                Url = "https://www.homologacao.nfce.fazenda.sp.gov.br/NFCeConsultaPublica/Paginas/ConsultaQRCode.aspx?"
            End If

            ' Must be assigned before the branches below that copy it. This is the same shared
            ' address as in production.
            UrlDefault = "https://www.sefaz.rs.gov.br/NFCE/NFCE-COM.aspx?"

            ' (RS e SP) Normalmente a URL de Homologação é mais fácil de ser encontrada em geral no site da 'argus' 
            ' ou "MD Sistemas", pois o aplicativo simulador da Emissão de Nota é referenciado e hospedado por este. 
            ' Detalhe é que podem estar utilizando uma base para simulação ou cache de dados do QR-Code. 
            ' A cada dia usando uma base diferente. Neste caso a consulta do QR-Code pode sair com erro, até a data de início de operação normal, ou seja, hoje 02 de julho de 2016

            If UF = MyEnum.C_UF.AC_SVRS Then
                Url = "http://www.hml.sefaznet.ac.gov.br/nfce/qrcode?"
            End If
            If UF = MyEnum.C_UF.AL_SVRS Then
                Url = UrlDefault
            End If
            If UF = MyEnum.C_UF.AP_SVRS Then
                Url = UrlDefault
            End If
            If UF = MyEnum.C_UF.BA Then
                Url = "http://nfe.sefaz.ba.gov.br/servicos/nfce/modulos/geral/NFCEC_consulta_chave_acesso.aspx?"
            End If
            If UF = MyEnum.C_UF.DF_SVRS Then
                Url = "http://dec.fazenda.df.gov.br/ConsultarNFCe.aspx?"
            End If
            If UF = MyEnum.C_UF.ES Then
                Url = UrlDefault
            End If
            If UF = MyEnum.C_UF.MA_SVAN Then
                Url = "http://www.hom.nfce.sefaz.ma.gov.br/portal/consultarNFCe.jsp?"
            End If
            If UF = MyEnum.C_UF.PA Then
                Url = "https://appnfc.sefa.pa.gov.br/portal-homologacao/view/consultas/nfce/nfceForm.seam?"
            End If
            If UF = MyEnum.C_UF.PB_SVRS Then
                Url = "https://www6.receita.pb.gov.br/atf/seg/SEGf_AcessarFuncao.jsp?cdFuncao=FIS_1410&"
            End If
            If UF = MyEnum.C_UF.PE Then
                Url = UrlDefault
            End If
            If UF = MyEnum.C_UF.PI_SRVS Then
                Url = "http://webas.sefaz.pi.gov.br/nfceweb/consultarNFCe.jsf?"
            End If
            If UF = MyEnum.C_UF.RJ_SVRS Then
                ' In test, RJ falls back to the shared default address, while production gives RJ
                ' its own address.
                Url = UrlDefault
            End If
            If UF = MyEnum.C_UF.RN_SVRS Then
                Url = UrlDefault
            End If
            If UF = MyEnum.C_UF.RO_SVRS Then
                Url = "http://www.nfce.sefin.ro.gov.br/consultanfce/consulta.jsp?"
            End If
            If UF = MyEnum.C_UF.RR_SVRS Then
                Url = UrlDefault
            End If
            If UF = MyEnum.C_UF.SC_SVRS Then
                Url = UrlDefault
            End If
            If UF = MyEnum.C_UF.SE_SVRS Then
                Url = UrlDefault
            End If
            If UF = MyEnum.C_UF.TO_SVRS Then
                Url = UrlDefault
            End If
        End If

        ' The result is never Nothing. An unsupported combination comes back as "".
        Return Url
    End Function
End Class
