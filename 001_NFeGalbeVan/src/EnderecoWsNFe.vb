''' <summary>
''' Builds the web service URL for an NF-e request from the service type, environment, UF and a
''' contingency flag. GetEnderecoWsNFe picks one of five per-service builders. Each builder first
''' gets a host and root path from GetUrlBase4G, then picks a path segment by UF, and joins the two.
''' Both steps apply the same contingency override, keyed on what Sefaz_Contigencia returns for the
''' UF, so the base and the segment are swapped together. Unsupported services and UFs give an empty
''' string. An Ambiente that is neither Producao nor Homologacao gives a URL with no base.
''' </summary>
Public Class EnderecoWsNFe

    ''' <summary>
    ''' Retornar endereço do WebService conforme o estado, ambiente e serviço
    ''' </summary>
    Public Overloads Shared Function GetEnderecoWsNFe(ByVal Servico As MyEnum.TpServico,
                                                      ByVal Ambiente As MyEnum.TP_Ambiente,
                                                      ByVal UF As MyEnum.C_UF,
                                                      ByVal Contigencia As Boolean) As String
        ' Dispatches on the service only; the UF, environment and contingency flag go unchanged to
        ' the chosen builder. Example: TpNFeStatusServico with SP, Producao and no contingency
        ' returns the SP production base ending in /ws/, followed by nfestatusservico4.asmx.
        Select Case Servico
            Case MyEnum.TpServico.TpNFeAutorizacao
                Return GetUrlEnviaLote(UF, Ambiente, Contigencia)
            Case MyEnum.TpServico.TpNFeConsultaProtocolo
                Return GetUrlConsultaNFe(UF, Ambiente, Contigencia)
            Case MyEnum.TpServico.TpNFeInutilizacao
                Return GetUrlInutilizacaoNFe(UF, Ambiente, Contigencia)
            Case MyEnum.TpServico.TpNFeRetAutorizacao
                Return GetUrlConsultaLote(UF, Ambiente, Contigencia)
            Case MyEnum.TpServico.TpNFeStatusServico
                Return GetUrlStatusServico(UF, Ambiente, Contigencia)
            ' TpNFeConsultaCadastro and TpRecepcaoEvento have no builder here, so they fall
            ' through to this branch and yield an empty string rather than an error.
            Case Else
                Return ""
        End Select
    End Function


    ''' <summary>
    ''' Returns the host and root path for the UF and environment. Every value ends in a slash so a
    ''' service segment can be appended directly. With contingency on, the per-UF choice made first
    ''' may then be replaced by a fixed contingency host.
    ''' </summary>
    Private Shared Function GetUrlBase4G(UF As MyEnum.C_UF, Ambiente As MyEnum.TP_Ambiente, Contigencia As Boolean) As String
        'Subistituido isso: https://nfe.sefazrs.rs.gov.br/ws/  url esta mudando toda hora
        Dim NfHomSvrs As String = "https://nfe-homologacao.svrs.rs.gov.br/ws/"
        ' The svrs pair serves the whole svrs group in normal mode and is reused below for the
        ' "RS" contingency case.
        Dim NfSvrs As String = "https://nfe.svrs.rs.gov.br/ws/"

        ' PA and MA_SVAN use this pair in normal mode; the "AN" contingency block below uses
        ' different hosts.
        Dim NfeSVC_HOM As String = "https://hom.sefazvirtual.fazenda.gov.br/"
        Dim NfeSVC_ As String = "https://www.sefazvirtual.fazenda.gov.br/"

        ' Stays empty if Ambiente matches neither Homologacao nor Producao, because each Case
        ' assigns only on those two values.
        Dim Url_Base As String = ""

        Select Case UF

            Case MyEnum.C_UF.AM

                If Ambiente = MyEnum.TP_Ambiente.Homologacao Then Url_Base = "https://homnfe.sefaz.am.gov.br/services2/services/"
                If Ambiente = MyEnum.TP_Ambiente.Producao Then Url_Base = "https://nfe.sefaz.am.gov.br/services2/services/"

            Case MyEnum.C_UF.BA

                If Ambiente = MyEnum.TP_Ambiente.Homologacao Then Url_Base = "https://hnfe.sefaz.ba.gov.br/webservices/"
                If Ambiente = MyEnum.TP_Ambiente.Producao Then Url_Base = "https://nfe.sefaz.ba.gov.br/webservices/"

            Case MyEnum.C_UF.CE

                If Ambiente = MyEnum.TP_Ambiente.Homologacao Then Url_Base = "https://nfeh.sefaz.ce.gov.br/nfe4/services/"
                If Ambiente = MyEnum.TP_Ambiente.Producao Then Url_Base = "https://nfe.sefaz.ce.gov.br/nfe4/services/"

            Case MyEnum.C_UF.GO

                If Ambiente = MyEnum.TP_Ambiente.Homologacao Then Url_Base = "https://homolog.sefaz.go.gov.br/nfe/services/"
                If Ambiente = MyEnum.TP_Ambiente.Producao Then Url_Base = "https://nfe.sefaz.go.gov.br/nfe/services/"

            Case MyEnum.C_UF.MG

                If Ambiente = MyEnum.TP_Ambiente.Homologacao Then Url_Base = "https://hnfe.fazenda.mg.gov.br/nfe2/services/"
                If Ambiente = MyEnum.TP_Ambiente.Producao Then Url_Base = "https://nfe.fazenda.mg.gov.br/nfe2/services/"

            Case MyEnum.C_UF.MS

                If Ambiente = MyEnum.TP_Ambiente.Homologacao Then Url_Base = "https://hom.nfe.sefaz.ms.gov.br/ws/"
                If Ambiente = MyEnum.TP_Ambiente.Producao Then Url_Base = "https://nfe.fazenda.ms.gov.br/ws/"

            Case MyEnum.C_UF.MT

                If Ambiente = MyEnum.TP_Ambiente.Homologacao Then Url_Base = "https://homologacao.sefaz.mt.gov.br/nfews/v2/services/"
                If Ambiente = MyEnum.TP_Ambiente.Producao Then Url_Base = "https://nfe.sefaz.mt.gov.br/nfews/v2/services/"

            Case MyEnum.C_UF.PE

                If Ambiente = MyEnum.TP_Ambiente.Homologacao Then Url_Base = "https://nfehomolog.sefaz.pe.gov.br/nfe-service/services/"
                If Ambiente = MyEnum.TP_Ambiente.Producao Then Url_Base = "https://nfe.sefaz.pe.gov.br/nfe-service/services/"

            Case MyEnum.C_UF.PR

                If Ambiente = MyEnum.TP_Ambiente.Homologacao Then Url_Base = "https://homologacao.nfe.sefa.pr.gov.br/nfe/"
                If Ambiente = MyEnum.TP_Ambiente.Producao Then Url_Base = "https://nfe.sefa.pr.gov.br/nfe/"

            Case MyEnum.C_UF.RS

                If Ambiente = MyEnum.TP_Ambiente.Homologacao Then Url_Base = "https://nfe-homologacao.sefazrs.rs.gov.br/ws/"
                If Ambiente = MyEnum.TP_Ambiente.Producao Then Url_Base = "https://nfe.sefazrs.rs.gov.br/ws/"

            Case MyEnum.C_UF.SP

                If Ambiente = MyEnum.TP_Ambiente.Homologacao Then Url_Base = "https://homologacao.nfe.fazenda.sp.gov.br/ws/"
                If Ambiente = MyEnum.TP_Ambiente.Producao Then Url_Base = "https://nfe.fazenda.sp.gov.br/ws/"

            ' PA and MA_SVAN share one host pair, so every builder also gives them identical
            ' service segments.
            Case MyEnum.C_UF.PA, MyEnum.C_UF.MA_SVAN

                If Ambiente = MyEnum.TP_Ambiente.Homologacao Then Url_Base = NfeSVC_HOM
                If Ambiente = MyEnum.TP_Ambiente.Producao Then Url_Base = NfeSVC_

            ' Select Case compares enum values, not names. AP has the same value as AP_SVRS (16)
            ' and ES_SVRS the same as ES (32), so both also land in this branch without being
            ' listed.
            Case MyEnum.C_UF.RO_SVRS, MyEnum.C_UF.AC_SVRS, MyEnum.C_UF.RR_SVRS,
                MyEnum.C_UF.AP_SVRS, MyEnum.C_UF.TO_SVRS, MyEnum.C_UF.PI_SRVS,
                MyEnum.C_UF.RN_SVRS, MyEnum.C_UF.PB_SVRS, MyEnum.C_UF.AL_SVRS,
                MyEnum.C_UF.SE_SVRS, MyEnum.C_UF.ES, MyEnum.C_UF.RJ_SVRS,
                MyEnum.C_UF.SC_SVRS, MyEnum.C_UF.DF_SVRS

                'Todos Sefaz via svrs
                If Ambiente = MyEnum.TP_Ambiente.Homologacao Then Url_Base = NfHomSvrs
                If Ambiente = MyEnum.TP_Ambiente.Producao Then Url_Base = NfSvrs

            ' Every named C_UF value is matched above, so this branch is reached only when an
            ' integer outside the enum's names is cast to C_UF.
            Case Else

                Url_Base = ""

        End Select


        ' Runs after the Select so it overrides the normal host. If Sefaz_Contigencia returns
        ' anything other than "AN" or "RS", the normal host is kept even with contingency on.
        If Contigencia Then
            ' The ElseIf calls Sefaz_Contigencia a second time instead of reusing this result, so
            ' it can run twice per base lookup.
            If Sefaz_Contigencia(UF) = "AN" Then
                If Ambiente = MyEnum.TP_Ambiente.Homologacao Then Url_Base = "https://hom.svc.fazenda.gov.br/"
                If Ambiente = MyEnum.TP_Ambiente.Producao Then Url_Base = "https://www.svc.fazenda.gov.br/"
            ElseIf Sefaz_Contigencia(UF) = "RS" Then
                ' For UFs already in the svrs group this leaves the base unchanged. For others,
                ' such as RS itself, it moves the request to the svrs hosts.
                If Ambiente = MyEnum.TP_Ambiente.Homologacao Then Url_Base = NfHomSvrs
                If Ambiente = MyEnum.TP_Ambiente.Producao Then Url_Base = NfSvrs
            End If
        End If

        ' Example: RS, Homologacao, contingency on, and Sefaz_Contigencia returning "AN" gives the
        ' homologation host set in the "AN" branch instead of the RS homologation host.
        Return Url_Base

    End Function

    ''' <summary>
    ''' Builds the Inutilizacao URL by joining the base from GetUrlBase4G with a per-UF segment.
    ''' Segments differ in letter case, file extension and query string from UF to UF. They are
    ''' appended verbatim with no normalisation.
    ''' </summary>
    Private Shared Function GetUrlInutilizacaoNFe(UF As MyEnum.C_UF, Ambiente As MyEnum.TP_Ambiente, Contigencia As Boolean) As String


        Dim Url_Servico As String = ""

        ' Computed before the UF check, so even a UF that ends in Case Else triggers the base
        ' lookup, including any Sefaz_Contigencia call.
        Dim Url_Base As String = GetUrlBase4G(UF, Ambiente, Contigencia)

        Select Case UF

            Case MyEnum.C_UF.AM

                Url_Servico = "NfeInutilizacao4"

            Case MyEnum.C_UF.BA

                Url_Servico = "NFeInutilizacao4/NFeInutilizacao4.asmx"

            Case MyEnum.C_UF.CE

                Url_Servico = "NFeInutilizacao4?wsdl"

            Case MyEnum.C_UF.GO

                Url_Servico = "NFeInutilizacao4?wsdl"

            Case MyEnum.C_UF.MG

                Url_Servico = "NFeInutilizacao4"

            Case MyEnum.C_UF.MS

                Url_Servico = "NFeInutilizacao4"

            Case MyEnum.C_UF.MT

                Url_Servico = "NfeInutilizacao4?wsdl"

            Case MyEnum.C_UF.PE

                Url_Servico = "NFeInutilizacao4"

            Case MyEnum.C_UF.PR

                Url_Servico = "NFeInutilizacao4"

            Case MyEnum.C_UF.RS

                Url_Servico = "nfeinutilizacao/nfeinutilizacao4.asmx"

            Case MyEnum.C_UF.SP

                Url_Servico = "nfeinutilizacao4.asmx"

            Case MyEnum.C_UF.PA, MyEnum.C_UF.MA_SVAN

                Url_Servico = "NFeInutilizacao4/NFeInutilizacao4.asmx"

            Case MyEnum.C_UF.RO_SVRS, MyEnum.C_UF.AC_SVRS, MyEnum.C_UF.RR_SVRS,
                MyEnum.C_UF.AP_SVRS, MyEnum.C_UF.TO_SVRS, MyEnum.C_UF.PI_SRVS,
                MyEnum.C_UF.RN_SVRS, MyEnum.C_UF.PB_SVRS, MyEnum.C_UF.AL_SVRS,
                MyEnum.C_UF.SE_SVRS, MyEnum.C_UF.ES, MyEnum.C_UF.RJ_SVRS,
                MyEnum.C_UF.SC_SVRS, MyEnum.C_UF.DF_SVRS

                'Todos Sefaz via svrs

                Url_Servico = "nfeinutilizacao/nfeinutilizacao4.asmx"

            ' Returns before the contingency block, so an unlisted UF yields an empty string even
            ' when contingency would have supplied a base.
            Case Else

                Return ""

        End Select


        ' Mirrors the base override in GetUrlBase4G so the segment matches the swapped host: "AN"
        ' takes the PA/MA_SVAN-style path, "RS" the svrs path. Both Ambiente branches assign the
        ' same value, so the per-UF segment survives only when Ambiente is neither value.
        If Contigencia Then
            If Sefaz_Contigencia(UF) = "AN" Then
                If Ambiente = MyEnum.TP_Ambiente.Homologacao Then Url_Servico = "NFeInutilizacao4/NFeInutilizacao4.asmx"
                If Ambiente = MyEnum.TP_Ambiente.Producao Then Url_Servico = "NFeInutilizacao4/NFeInutilizacao4.asmx"
            ElseIf Sefaz_Contigencia(UF) = "RS" Then
                If Ambiente = MyEnum.TP_Ambiente.Homologacao Then Url_Servico = "nfeinutilizacao/nfeinutilizacao4.asmx"
                If Ambiente = MyEnum.TP_Ambiente.Producao Then Url_Servico = "nfeinutilizacao/nfeinutilizacao4.asmx"
            End If
        End If

        ' Example: AM, Producao, no contingency gives the AM production base ending in /services/
        ' plus NfeInutilizacao4. No extension or query is added.
        Return Url_Base & Url_Servico

    End Function

    ''' <summary>
    ''' Builds the URL for sending a batch of NF-e for authorisation. It uses the same
    ''' base-plus-segment scheme, the same early return and the same contingency rules as
    ''' GetUrlInutilizacaoNFe.
    ''' </summary>
    Private Shared Function GetUrlEnviaLote(UF As MyEnum.C_UF, Ambiente As MyEnum.TP_Ambiente, Contigencia As Boolean) As String

        Dim Url_Base As String = GetUrlBase4G(UF, Ambiente, Contigencia)

        Dim Url_Servico As String = ""

        Select Case UF

            Case MyEnum.C_UF.AM

                Url_Servico = "NfeAutorizacao4"

            Case MyEnum.C_UF.BA

                Url_Servico = "NFeAutorizacao4/NFeAutorizacao4.asmx"

            Case MyEnum.C_UF.CE

                Url_Servico = "NFeAutorizacao4?wsdl"

            Case MyEnum.C_UF.GO

                Url_Servico = "NFeAutorizacao4?wsdl"

            Case MyEnum.C_UF.MG

                Url_Servico = "NFeAutorizacao4"

            Case MyEnum.C_UF.MS

                Url_Servico = "NFeAutorizacao4"

            Case MyEnum.C_UF.MT

                Url_Servico = "NfeAutorizacao4?wsdl"

            Case MyEnum.C_UF.PE

                Url_Servico = "NFeAutorizacao4"

            Case MyEnum.C_UF.PR

                Url_Servico = "NFeAutorizacao4"

            Case MyEnum.C_UF.RS

                ' RS and the svrs group share this segment but not the host, so their URLs differ
                ' only in the base from GetUrlBase4G.
                Url_Servico = "NfeAutorizacao/NFeAutorizacao4.asmx"

            Case MyEnum.C_UF.SP

                Url_Servico = "nfeautorizacao4.asmx"

            Case MyEnum.C_UF.PA, MyEnum.C_UF.MA_SVAN

                Url_Servico = "NFeAutorizacao4/NFeAutorizacao4.asmx"

            Case MyEnum.C_UF.RO_SVRS, MyEnum.C_UF.AC_SVRS, MyEnum.C_UF.RR_SVRS,
                MyEnum.C_UF.AP_SVRS, MyEnum.C_UF.TO_SVRS, MyEnum.C_UF.PI_SRVS,
                MyEnum.C_UF.RN_SVRS, MyEnum.C_UF.PB_SVRS, MyEnum.C_UF.AL_SVRS,
                MyEnum.C_UF.SE_SVRS, MyEnum.C_UF.ES, MyEnum.C_UF.RJ_SVRS,
                MyEnum.C_UF.SC_SVRS, MyEnum.C_UF.DF_SVRS

                'Todos Sefaz via svrs

                Url_Servico = "NfeAutorizacao/NFeAutorizacao4.asmx"

            ' An unlisted UF returns an empty string here and never reaches the contingency
            ' override.
            Case Else

                Return ""

        End Select




        ' "AN" switches to the PA/MA_SVAN segment and "RS" to the svrs segment, keeping the
        ' segment in the same host family as the base chosen in GetUrlBase4G.
        If Contigencia Then
            If Sefaz_Contigencia(UF) = "AN" Then
                If Ambiente = MyEnum.TP_Ambiente.Homologacao Then Url_Servico = "NFeAutorizacao4/NFeAutorizacao4.asmx"
                If Ambiente = MyEnum.TP_Ambiente.Producao Then Url_Servico = "NFeAutorizacao4/NFeAutorizacao4.asmx"
            ElseIf Sefaz_Contigencia(UF) = "RS" Then
                If Ambiente = MyEnum.TP_Ambiente.Homologacao Then Url_Servico = "NfeAutorizacao/NFeAutorizacao4.asmx"
                If Ambiente = MyEnum.TP_Ambiente.Producao Then Url_Servico = "NfeAutorizacao/NFeAutorizacao4.asmx"
            End If
        End If

        ' Example: CE, Homologacao, no contingency yields the CE homologation base ending in
        ' /nfe4/services/ plus NFeAutorizacao4?wsdl, so the query string is part of the returned
        ' URL.
        Return Url_Base & Url_Servico

    End Function

    ''' <summary>
    ''' Builds the URL for fetching the processing result of a batch sent earlier through
    ''' GetUrlEnviaLote. Structure, early return and contingency rules match the other builders;
    ''' only the segment names differ.
    ''' </summary>
    Private Shared Function GetUrlConsultaLote(UF As MyEnum.C_UF, Ambiente As MyEnum.TP_Ambiente, Contigencia As Boolean) As String

        Dim Url_Base As String = GetUrlBase4G(UF, Ambiente, Contigencia)

        Dim Url_Servico As String = ""

        Select Case UF

            Case MyEnum.C_UF.AM

                Url_Servico = "NfeRetAutorizacao4"

            Case MyEnum.C_UF.BA

                Url_Servico = "NFeRetAutorizacao4/NFeRetAutorizacao4.asmx"

            Case MyEnum.C_UF.CE

                ' CE uses uppercase ?WSDL here while GO and MT use lowercase; each string is
                ' returned exactly as written.
                Url_Servico = "NFeRetAutorizacao4?WSDL"

            Case MyEnum.C_UF.GO

                Url_Servico = "NFeRetAutorizacao4?wsdl"

            Case MyEnum.C_UF.MG

                Url_Servico = "NFeRetAutorizacao4"

            Case MyEnum.C_UF.MS

                Url_Servico = "NFeRetAutorizacao4"

            Case MyEnum.C_UF.MT

                Url_Servico = "NfeRetAutorizacao4?wsdl"

            Case MyEnum.C_UF.PE

                Url_Servico = "NFeRetAutorizacao4"

            Case MyEnum.C_UF.PR

                Url_Servico = "NFeRetAutorizacao4"

            Case MyEnum.C_UF.RS

                Url_Servico = "NfeRetAutorizacao/NFeRetAutorizacao4.asmx"

            Case MyEnum.C_UF.SP

                Url_Servico = "nferetautorizacao4.asmx"

            Case MyEnum.C_UF.PA, MyEnum.C_UF.MA_SVAN

                Url_Servico = "NFeRetAutorizacao4/NFeRetAutorizacao4.asmx"

            Case MyEnum.C_UF.RO_SVRS, MyEnum.C_UF.AC_SVRS, MyEnum.C_UF.RR_SVRS,
                MyEnum.C_UF.AP_SVRS, MyEnum.C_UF.TO_SVRS, MyEnum.C_UF.PI_SRVS,
                MyEnum.C_UF.RN_SVRS, MyEnum.C_UF.PB_SVRS, MyEnum.C_UF.AL_SVRS,
                MyEnum.C_UF.SE_SVRS, MyEnum.C_UF.ES, MyEnum.C_UF.RJ_SVRS,
                MyEnum.C_UF.SC_SVRS, MyEnum.C_UF.DF_SVRS

                'Todos Sefaz via svrs

                Url_Servico = "NfeRetAutorizacao/NFeRetAutorizacao4.asmx"

            Case Else

                ' Returns empty for an unlisted UF before any contingency override is applied.
                Return ""

        End Select


        ' Same override as in the other builders: "AN" takes the PA/MA_SVAN segment, "RS" the svrs
        ' segment.
        If Contigencia Then
            If Sefaz_Contigencia(UF) = "AN" Then
                If Ambiente = MyEnum.TP_Ambiente.Homologacao Then Url_Servico = "NFeRetAutorizacao4/NFeRetAutorizacao4.asmx"
                If Ambiente = MyEnum.TP_Ambiente.Producao Then Url_Servico = "NFeRetAutorizacao4/NFeRetAutorizacao4.asmx"
            ElseIf Sefaz_Contigencia(UF) = "RS" Then
                If Ambiente = MyEnum.TP_Ambiente.Homologacao Then Url_Servico = "NfeRetAutorizacao/NFeRetAutorizacao4.asmx"
                If Ambiente = MyEnum.TP_Ambiente.Producao Then Url_Servico = "NfeRetAutorizacao/NFeRetAutorizacao4.asmx"
            End If
        End If

        Return Url_Base & Url_Servico

    End Function

    ''' <summary>
    ''' Builds the protocol lookup URL. AM, MT, RS and the svrs group use segments named
    ''' NfeConsulta, while the other UFs use NFeConsultaProtocolo, so the segment name cannot be
    ''' derived from the service type alone.
    ''' </summary>
    Private Shared Function GetUrlConsultaNFe(UF As MyEnum.C_UF, Ambiente As MyEnum.TP_Ambiente, Contigencia As Boolean) As String

        Dim Url_Base As String = GetUrlBase4G(UF, Ambiente, Contigencia)

        Dim Url_Servico As String = ""

        Select Case UF

            Case MyEnum.C_UF.AM

                Url_Servico = "NfeConsulta4"

            Case MyEnum.C_UF.BA

                Url_Servico = "NFeConsultaProtocolo4/NFeConsultaProtocolo4.asmx"

            Case MyEnum.C_UF.CE

                Url_Servico = "NFeConsultaProtocolo4"

            Case MyEnum.C_UF.GO

                Url_Servico = "NFeConsultaProtocolo4"

            Case MyEnum.C_UF.MG

                Url_Servico = "NFeConsultaProtocolo4"

            Case MyEnum.C_UF.MS

                Url_Servico = "NFeConsultaProtocolo4"

            Case MyEnum.C_UF.MT

                Url_Servico = "NfeConsulta4?wsdl"

            Case MyEnum.C_UF.PE

                Url_Servico = "NFeConsultaProtocolo4"

            Case MyEnum.C_UF.PR

                Url_Servico = "NFeConsultaProtocolo4"

            Case MyEnum.C_UF.RS

                Url_Servico = "NfeConsulta/NfeConsulta4.asmx"

            Case MyEnum.C_UF.SP

                Url_Servico = "nfeconsultaprotocolo4.asmx"

            Case MyEnum.C_UF.PA, MyEnum.C_UF.MA_SVAN

                Url_Servico = "NFeConsultaProtocolo4/NFeConsultaProtocolo4.asmx"

            Case MyEnum.C_UF.RO_SVRS, MyEnum.C_UF.AC_SVRS, MyEnum.C_UF.RR_SVRS,
                MyEnum.C_UF.AP_SVRS, MyEnum.C_UF.TO_SVRS, MyEnum.C_UF.PI_SRVS,
                MyEnum.C_UF.RN_SVRS, MyEnum.C_UF.PB_SVRS, MyEnum.C_UF.AL_SVRS,
                MyEnum.C_UF.SE_SVRS, MyEnum.C_UF.ES, MyEnum.C_UF.RJ_SVRS,
                MyEnum.C_UF.SC_SVRS, MyEnum.C_UF.DF_SVRS

                'Todos Sefaz via svrs

                Url_Servico = "NfeConsulta/NfeConsulta4.asmx"

            Case Else

                ' Returns empty for an unlisted UF without applying contingency.
                Return ""

        End Select


        ' Under "AN", even UFs whose normal segment is NfeConsulta get the NFeConsultaProtocolo4
        ' path, because the base is also swapped to the "AN" host.
        If Contigencia Then
            If Sefaz_Contigencia(UF) = "AN" Then
                If Ambiente = MyEnum.TP_Ambiente.Homologacao Then Url_Servico = "NFeConsultaProtocolo4/NFeConsultaProtocolo4.asmx"
                If Ambiente = MyEnum.TP_Ambiente.Producao Then Url_Servico = "NFeConsultaProtocolo4/NFeConsultaProtocolo4.asmx"
            ElseIf Sefaz_Contigencia(UF) = "RS" Then
                If Ambiente = MyEnum.TP_Ambiente.Homologacao Then Url_Servico = "NfeConsulta/NfeConsulta4.asmx"
                If Ambiente = MyEnum.TP_Ambiente.Producao Then Url_Servico = "NfeConsulta/NfeConsulta4.asmx"
            End If
        End If

        Return Url_Base & Url_Servico

    End Function

    ''' <summary>
    ''' Builds the service status URL with the same base lookup, per-UF segment and contingency
    ''' override as the other four builders.
    ''' </summary>
    Private Shared Function GetUrlStatusServico(UF As MyEnum.C_UF, Ambiente As MyEnum.TP_Ambiente, Contigencia As Boolean) As String

        Dim Url_Base As String = GetUrlBase4G(UF, Ambiente, Contigencia)

        Dim Url_Servico As String = ""

        Select Case UF

            Case MyEnum.C_UF.AM

                Url_Servico = "NfeStatusServico4"

            Case MyEnum.C_UF.BA

                Url_Servico = "NFeStatusServico4/NFeStatusServico4.asmx"

            Case MyEnum.C_UF.CE

                Url_Servico = "NFeStatusServico4?WSDL"

            Case MyEnum.C_UF.GO

                Url_Servico = "NFeStatusServico4?wsdl"

            Case MyEnum.C_UF.MG

                Url_Servico = "NFeStatusServico4"

            Case MyEnum.C_UF.MS

                Url_Servico = "NFeStatusServico4"

            Case MyEnum.C_UF.MT

                Url_Servico = "NfeStatusServico4?wsdl"

            Case MyEnum.C_UF.PE

                Url_Servico = "NFeStatusServico4"

            Case MyEnum.C_UF.PR

                Url_Servico = "NFeStatusServico4"

            Case MyEnum.C_UF.RS

                Url_Servico = "NfeStatusServico/NfeStatusServico4.asmx"

            Case MyEnum.C_UF.SP

                Url_Servico = "nfestatusservico4.asmx"

            Case MyEnum.C_UF.PA, MyEnum.C_UF.MA_SVAN

                Url_Servico = "NFeStatusServico4/NFeStatusServico4.asmx"

            Case MyEnum.C_UF.RO_SVRS, MyEnum.C_UF.AC_SVRS, MyEnum.C_UF.RR_SVRS,
                MyEnum.C_UF.AP_SVRS, MyEnum.C_UF.TO_SVRS, MyEnum.C_UF.PI_SRVS,
                MyEnum.C_UF.RN_SVRS, MyEnum.C_UF.PB_SVRS, MyEnum.C_UF.AL_SVRS,
                MyEnum.C_UF.SE_SVRS, MyEnum.C_UF.ES, MyEnum.C_UF.RJ_SVRS,
                MyEnum.C_UF.SC_SVRS, MyEnum.C_UF.DF_SVRS

                'Todos Sefaz via svrs

                Url_Servico = "NfeStatusServico/NfeStatusServico4.asmx"

            Case Else

                ' Returns empty for an unlisted UF, skipping the contingency block.
                Return ""

        End Select


        If Contigencia Then
            If Sefaz_Contigencia(UF) = "AN" Then
                If Ambiente = MyEnum.TP_Ambiente.Homologacao Then Url_Servico = "NFeStatusServico4/NFeStatusServico4.asmx"
                If Ambiente = MyEnum.TP_Ambiente.Producao Then Url_Servico = "NFeStatusServico4/NFeStatusServico4.asmx"
            ElseIf Sefaz_Contigencia(UF) = "RS" Then
                If Ambiente = MyEnum.TP_Ambiente.Homologacao Then Url_Servico = "NfeStatusServico/NfeStatusServico4.asmx"
                If Ambiente = MyEnum.TP_Ambiente.Producao Then Url_Servico = "NfeStatusServico/NfeStatusServico4.asmx"
            End If
        End If

        ' Example: DF_SVRS, Producao, contingency off gives the svrs production base plus
        ' NfeStatusServico/NfeStatusServico4.asmx.
        Return Url_Base & Url_Servico

    End Function

    
End Class
