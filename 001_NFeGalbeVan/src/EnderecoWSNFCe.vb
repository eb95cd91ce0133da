''' <summary>
''' Builds the NFC-e web service URL for a given state, environment and service by joining a base
''' address with a service path. GetEnderecoWsNFCe picks one of six private builders by service
''' type. Each builder first gets its base from GetUrlBaseNFCe4G, which depends on state and
''' environment, and then picks its own path by state. When the contingency flag is set, a builder
''' may replace only the path, based on the code Sefaz_Contigencia returns for the state; the base
''' stays the state's own. An unlisted service or state gives an empty string rather than an error,
''' and the class keeps no state between calls.
''' </summary>
Public Class EnderecoWSNFCe
    ''' <summary>
    ''' Dispatches on the service type and passes state, environment and the contingency flag to a
    ''' builder unchanged. TpNFeConsultaProtocolo is routed to GetUrlConsultaNFCe, and
    ''' TpNFeRetAutorizacao is routed to GetUrlConsultaLote.
    ''' </summary>
    Public Shared Function GetEnderecoWsNFCe(ByVal Servico As MyEnum.TpServico, ByVal Ambiente As MyEnum.TP_Ambiente,
                                             ByVal UF As MyEnum.C_UF, ByVal Contigencia As Boolean) As String
        Select Case Servico
            Case MyEnum.TpServico.TpNFeAutorizacao : Return GetUrlEnviaLote(UF, Ambiente, Contigencia)
            Case MyEnum.TpServico.TpNFeConsultaProtocolo : Return GetUrlConsultaNFCe(UF, Ambiente, Contigencia)
            Case MyEnum.TpServico.TpNFeInutilizacao : Return GetUrlInutilizacaoNFCe(UF, Ambiente, Contigencia)
            Case MyEnum.TpServico.TpNFeRetAutorizacao : Return GetUrlConsultaLote(UF, Ambiente, Contigencia)
            Case MyEnum.TpServico.TpNFeStatusServico : Return GetUrlStatusServico(UF, Ambiente, Contigencia)
            Case MyEnum.TpServico.TpRecepcaoEvento : Return GetUrlRecepcaoEventos(UF, Ambiente, Contigencia)
            ' Any other service type returns an empty string instead of throwing, so callers have
            ' to test the result before using it as an address.
            Case Else : Return ""
        End Select
    End Function

    Private Shared Function GetUrlRecepcaoEventos(uF As MyEnum.C_UF, ambiente As MyEnum.TP_Ambiente, contigencia As Boolean) As String
        Dim Url_Servico As String
        Dim Url_Base As String = GetUrlBaseNFCe4G(uF, ambiente)

        Select Case uF
            Case MyEnum.C_UF.AM : Url_Servico = "RecepcaoEvento4"
            ' An empty path makes the result just the base. For CE, MG and PE the base is empty as
            ' well, so the whole URL comes back empty.
            Case MyEnum.C_UF.CE : Url_Servico = ""
            ' The GO paths here and in the other builders end in "?wsdl", so the returned address
            ' carries that query string.
            Case MyEnum.C_UF.GO : Url_Servico = "NFeRecepcaoEvento4?wsdl"
            Case MyEnum.C_UF.MG : Url_Servico = ""
            Case MyEnum.C_UF.MS : Url_Servico = "NFeRecepcaoEvento4"
            Case MyEnum.C_UF.MT : Url_Servico = "RecepcaoEvento4"
            Case MyEnum.C_UF.PE : Url_Servico = ""
            Case MyEnum.C_UF.PR : Url_Servico = "NFeRecepcaoEvento4"
            Case MyEnum.C_UF.RS : Url_Servico = "recepcaoevento/recepcaoevento4.asmx"
            Case MyEnum.C_UF.SP : Url_Servico = "NFeRecepcaoEvento4.asmx"
            Case MyEnum.C_UF.PA, MyEnum.C_UF.MA_SVAN : Url_Servico = ""
            Case MyEnum.C_UF.RO_SVRS, MyEnum.C_UF.AC_SVRS, MyEnum.C_UF.RR_SVRS, MyEnum.C_UF.AP_SVRS, MyEnum.C_UF.TO_SVRS,
             MyEnum.C_UF.PI_SRVS, MyEnum.C_UF.RN_SVRS, MyEnum.C_UF.PB_SVRS, MyEnum.C_UF.AL_SVRS, MyEnum.C_UF.SE_SVRS,
                MyEnum.C_UF.BA, MyEnum.C_UF.ES, MyEnum.C_UF.RJ_SVRS, MyEnum.C_UF.SC_SVRS, MyEnum.C_UF.DF_SVRS : Url_Servico = "recepcaoevento/recepcaoevento4.asmx"
            ' Unlisted states return an empty string here, before the contingency block runs, so
            ' the contingency flag has no effect for them.
            Case Else : Return ""
        End Select
        If contigencia Then
            ' Sefaz_Contigencia is evaluated once here and again in the ElseIf when the first test
            ' fails. With "AN" the path is cleared, so only the base is returned.
            If Sefaz_Contigencia(uF) = "AN" Then
                Url_Servico = ""
            ElseIf Sefaz_Contigencia(uF) = "RS" Then
                Url_Servico = "recepcaoevento/recepcaoevento4.asmx"
            End If
        End If
        Return Url_Base & Url_Servico
    End Function

    ''' <summary>
    ''' Base address lookup shared by every path builder. Each state branch runs two independent If
    ''' tests on Ambiente. An environment value other than Homologacao or Producao matches neither,
    ''' so Resultado keeps its initial empty value.
    ''' </summary>
    Private Shared Function GetUrlBaseNFCe4G(ByVal UF As MyEnum.C_UF, ByVal Ambiente As MyEnum.TP_Ambiente) As String
        ' Shared SVRS base that some states in this table point to. Each service path, which
        ' starts with its own folder, is appended after it.
        Dim url_rs_h As String = "https://nfce-homologacao.svrs.rs.gov.br/ws/"
        Dim url_rs_p As String = "https://nfce.svrs.rs.gov.br/ws/"
        Dim url_ma_h As String = ""
        ' Starts empty, so any state or environment that no branch assigns returns an empty base.
        Dim Resultado As String = ""
        Select Case UF
            Case MyEnum.C_UF.AM
                ' The enum values are distinct, so at most one of the two Ifs assigns Resultado.
                ' An ElseIf would give the same result.
                If Ambiente = MyEnum.TP_Ambiente.Homologacao Then
                    Resultado = "https://homnfce.sefaz.am.gov.br/nfce-services/services/"
                End If
                If Ambiente = MyEnum.TP_Ambiente.Producao Then
                    Resultado = "https://nfce.sefaz.am.gov.br/nfce-services/services/"
                End If
            ' BA is listed apart from the _SVRS group here. In the path functions it shares their
            ' paths.
            Case MyEnum.C_UF.BA
                If Ambiente = MyEnum.TP_Ambiente.Homologacao Then
                    Resultado = url_rs_h
                End If
                If Ambiente = MyEnum.TP_Ambiente.Producao Then
                    Resultado = url_rs_p
                End If

            Case MyEnum.C_UF.CE
                If Ambiente = MyEnum.TP_Ambiente.Homologacao Then
                    Resultado = ""
                End If
                If Ambiente = MyEnum.TP_Ambiente.Producao Then
                    Resultado = ""
                End If
            Case MyEnum.C_UF.GO
                If Ambiente = MyEnum.TP_Ambiente.Homologacao Then
                    Resultado = "https://homolog.sefaz.go.gov.br/nfe/services/"
                End If
                If Ambiente = MyEnum.TP_Ambiente.Producao Then
                    Resultado = "https://nfe.sefaz.go.gov.br/nfe/services/"
                End If
            Case MyEnum.C_UF.MG
                If Ambiente = MyEnum.TP_Ambiente.Homologacao Then
                    Resultado = ""
                End If
                If Ambiente = MyEnum.TP_Ambiente.Producao Then
                    Resultado = ""
                End If
            Case MyEnum.C_UF.MS
                If Ambiente = MyEnum.TP_Ambiente.Homologacao Then
                    Resultado = "https://homologacao.nfce.fazenda.ms.gov.br/ws/"
                End If
                If Ambiente = MyEnum.TP_Ambiente.Producao Then
                    Resultado = "https://nfce.fazenda.ms.gov.br/ws/"
                End If
            Case MyEnum.C_UF.MT
                If Ambiente = MyEnum.TP_Ambiente.Homologacao Then
                    Resultado = "https://homologacao.sefaz.mt.gov.br/nfcews/services/"
                End If
                If Ambiente = MyEnum.TP_Ambiente.Producao Then
                    Resultado = "https://nfce.sefaz.mt.gov.br/nfcews/v2/services/"
                End If
            Case MyEnum.C_UF.PE
                If Ambiente = MyEnum.TP_Ambiente.Homologacao Then
                    Resultado = ""
                End If
                If Ambiente = MyEnum.TP_Ambiente.Producao Then
                    Resultado = ""
                End If
            Case MyEnum.C_UF.PR
                If Ambiente = MyEnum.TP_Ambiente.Homologacao Then
                    Resultado = "https://homologacao.nfce.sefa.pr.gov.br/nfce/"
                End If
                If Ambiente = MyEnum.TP_Ambiente.Producao Then
                    Resultado = "https://nfce.sefa.pr.gov.br/nfce/"
                End If
            ' RS uses its own sefazrs host. The SVRS group and BA use the svrs host in url_rs_h
            ' and url_rs_p, although the path strings they receive match those of RS in every
            ' builder.
            Case MyEnum.C_UF.RS
                If Ambiente = MyEnum.TP_Ambiente.Homologacao Then
                    Resultado = "https://nfce-homologacao.sefazrs.rs.gov.br/ws/"
                End If
                If Ambiente = MyEnum.TP_Ambiente.Producao Then
                    Resultado = "https://nfce.sefazrs.rs.gov.br/ws/"
                End If
            Case MyEnum.C_UF.SP
                If Ambiente = MyEnum.TP_Ambiente.Homologacao Then
                    Resultado = "https://homologacao.nfce.fazenda.sp.gov.br/ws/"
                End If
                If Ambiente = MyEnum.TP_Ambiente.Producao Then
                    Resultado = "https://nfce.fazenda.sp.gov.br/ws/"
                End If

            Case MyEnum.C_UF.PA, MyEnum.C_UF.MA_SVAN
                If Ambiente = MyEnum.TP_Ambiente.Homologacao Then
                    Resultado = url_ma_h
                End If

                If Ambiente = MyEnum.TP_Ambiente.Producao Then
                    Resultado = ""
                End If

            ' Every state in this group, plus BA above, gets the same two SVRS bases. A state
            ' added to the SVRS group in the path builders also needs to be listed here or under
            ' BA, or its base falls through to the empty Case Else.
            Case MyEnum.C_UF.RO_SVRS, MyEnum.C_UF.AC_SVRS, MyEnum.C_UF.RR_SVRS, MyEnum.C_UF.AP_SVRS, MyEnum.C_UF.TO_SVRS,
                 MyEnum.C_UF.PI_SRVS, MyEnum.C_UF.RN_SVRS, MyEnum.C_UF.PB_SVRS, MyEnum.C_UF.AL_SVRS, MyEnum.C_UF.SE_SVRS,
                 MyEnum.C_UF.ES, MyEnum.C_UF.RJ_SVRS, MyEnum.C_UF.SC_SVRS, MyEnum.C_UF.DF_SVRS
                If Ambiente = MyEnum.TP_Ambiente.Homologacao Then
                    Resultado = url_rs_h
                End If
                If Ambiente = MyEnum.TP_Ambiente.Producao Then
                    Resultado = url_rs_p
                End If
            ' Any other state gives an empty base. Its builder then either returns the bare path
            ' or also hits its own Case Else.
            Case Else : Resultado = ""
        End Select
        Return Resultado
    End Function

    Private Shared Function GetUrlInutilizacaoNFCe(ByVal UF As MyEnum.C_UF, ByVal Ambiente As MyEnum.TP_Ambiente,
                                                   ByVal Contigencia As Boolean) As String
        Dim Url_Servico As String
        Dim Url_Base As String = GetUrlBaseNFCe4G(UF, Ambiente)
        Select Case UF
            Case MyEnum.C_UF.AM : Url_Servico = "NfeInutilizacao4"
            Case MyEnum.C_UF.CE : Url_Servico = ""
            Case MyEnum.C_UF.GO : Url_Servico = "NFeInutilizacao4?wsdl"
            Case MyEnum.C_UF.MG : Url_Servico = "NFeInutilizacao4"
            Case MyEnum.C_UF.MS : Url_Servico = "NFeInutilizacao4"
            Case MyEnum.C_UF.MT : Url_Servico = "NfeInutilizacao4"
            Case MyEnum.C_UF.PE : Url_Servico = ""
            Case MyEnum.C_UF.PR : Url_Servico = "NFeInutilizacao4"
            Case MyEnum.C_UF.RS : Url_Servico = "nfeinutilizacao/nfeinutilizacao4.asmx"
            Case MyEnum.C_UF.SP : Url_Servico = "NFeInutilizacao4.asmx"
            Case MyEnum.C_UF.PA, MyEnum.C_UF.MA_SVAN : Url_Servico = ""
            Case MyEnum.C_UF.RO_SVRS, MyEnum.C_UF.AC_SVRS, MyEnum.C_UF.RR_SVRS, MyEnum.C_UF.AP_SVRS, MyEnum.C_UF.TO_SVRS,
             MyEnum.C_UF.PI_SRVS, MyEnum.C_UF.RN_SVRS, MyEnum.C_UF.PB_SVRS, MyEnum.C_UF.AL_SVRS, MyEnum.C_UF.SE_SVRS,
             MyEnum.C_UF.BA, MyEnum.C_UF.ES, MyEnum.C_UF.RJ_SVRS, MyEnum.C_UF.SC_SVRS, MyEnum.C_UF.DF_SVRS : Url_Servico = "nfeinutilizacao/nfeinutilizacao4.asmx"
            Case Else : Return ""
        End Select
        ' Under contingency, both the "AN" and the "RS" code clear the path, so the result is only
        ' the state's base address.
        If Contigencia Then
            If Sefaz_Contigencia(UF) = "AN" Then
                Url_Servico = ""
            ElseIf Sefaz_Contigencia(UF) = "RS" Then
                Url_Servico = ""
            End If
        End If

        Return Url_Base & Url_Servico
    End Function

    Private Shared Function GetUrlEnviaLote(ByVal UF As MyEnum.C_UF, ByVal Ambiente As MyEnum.TP_Ambiente,
                                            ByVal Contigencia As Boolean) As String
        Dim Url_Servico As String
        Dim Url_Base As String = GetUrlBaseNFCe4G(UF, Ambiente)
        Select Case UF
            Case MyEnum.C_UF.AM : Url_Servico = "NfeAutorizacao4"
            Case MyEnum.C_UF.CE : Url_Servico = ""
            Case MyEnum.C_UF.GO : Url_Servico = "NFeAutorizacao4?wsdl"
            Case MyEnum.C_UF.MG : Url_Servico = "NFeAutorizacao4"
            Case MyEnum.C_UF.MS : Url_Servico = "NFeAutorizacao4"
            Case MyEnum.C_UF.MT : Url_Servico = "NfeAutorizacao4"
            Case MyEnum.C_UF.PE : Url_Servico = ""
            Case MyEnum.C_UF.PR : Url_Servico = "NFeAutorizacao4"
            Case MyEnum.C_UF.RS : Url_Servico = "NfeAutorizacao/NFeAutorizacao4.asmx"
            Case MyEnum.C_UF.SP : Url_Servico = "NFeAutorizacao4.asmx"
            Case MyEnum.C_UF.PA, MyEnum.C_UF.MA_SVAN : Url_Servico = ""
            Case MyEnum.C_UF.RO_SVRS, MyEnum.C_UF.AC_SVRS, MyEnum.C_UF.RR_SVRS, MyEnum.C_UF.AP_SVRS, MyEnum.C_UF.TO_SVRS,
             MyEnum.C_UF.PI_SRVS, MyEnum.C_UF.RN_SVRS, MyEnum.C_UF.PB_SVRS, MyEnum.C_UF.AL_SVRS, MyEnum.C_UF.SE_SVRS,
             MyEnum.C_UF.BA, MyEnum.C_UF.ES, MyEnum.C_UF.RJ_SVRS, MyEnum.C_UF.SC_SVRS, MyEnum.C_UF.DF_SVRS : Url_Servico = "NfeAutorizacao/NFeAutorizacao4.asmx"
            Case Else : Return ""
        End Select
        ' Both known contingency codes clear the path here, as in the inutilização builder,
        ' leaving just the state's base.
        If Contigencia Then
            If Sefaz_Contigencia(UF) = "AN" Then
                Url_Servico = ""
            ElseIf Sefaz_Contigencia(UF) = "RS" Then
                Url_Servico = ""
            End If
        End If

        Return Url_Base & Url_Servico
    End Function

    ''' <summary>
    ''' Used for TpNFeRetAutorizacao, the lookup of a submitted batch's result. It keeps the same
    ''' per-state layout as the authorization builder, with "Ret" inserted into each path.
    ''' </summary>
    Private Shared Function GetUrlConsultaLote(ByVal UF As MyEnum.C_UF, ByVal Ambiente As MyEnum.TP_Ambiente,
                                               ByVal Contigencia As Boolean) As String
        Dim Url_Servico As String
        Dim Url_Base As String = GetUrlBaseNFCe4G(UF, Ambiente)
        Select Case UF
            Case MyEnum.C_UF.AM : Url_Servico = "NfeRetAutorizacao4"
            Case MyEnum.C_UF.CE : Url_Servico = ""
            Case MyEnum.C_UF.GO : Url_Servico = "NFeRetAutorizacao4?wsdl"
            Case MyEnum.C_UF.MG : Url_Servico = "NFeRetAutorizacao4"
            Case MyEnum.C_UF.MS : Url_Servico = "NFeRetAutorizacao4"
            Case MyEnum.C_UF.MT : Url_Servico = "NfeRetAutorizacao4"
            Case MyEnum.C_UF.PE : Url_Servico = ""
            Case MyEnum.C_UF.PR : Url_Servico = "NFeRetAutorizacao4"
            Case MyEnum.C_UF.RS : Url_Servico = "NfeRetAutorizacao/NFeRetAutorizacao4.asmx"
            Case MyEnum.C_UF.SP : Url_Servico = "NFeRetAutorizacao4.asmx"
            Case MyEnum.C_UF.PA, MyEnum.C_UF.MA_SVAN : Url_Servico = ""
            Case MyEnum.C_UF.RO_SVRS, MyEnum.C_UF.AC_SVRS, MyEnum.C_UF.RR_SVRS, MyEnum.C_UF.AP_SVRS, MyEnum.C_UF.TO_SVRS,
            MyEnum.C_UF.PI_SRVS, MyEnum.C_UF.RN_SVRS, MyEnum.C_UF.PB_SVRS, MyEnum.C_UF.AL_SVRS, MyEnum.C_UF.SE_SVRS,
            MyEnum.C_UF.BA, MyEnum.C_UF.ES, MyEnum.C_UF.RJ_SVRS, MyEnum.C_UF.SC_SVRS, MyEnum.C_UF.DF_SVRS : Url_Servico = "NfeRetAutorizacao/NFeRetAutorizacao4.asmx"
            Case Else : Return ""
        End Select
        ' Both known contingency codes clear the path, so the caller receives only the base
        ' address.
        If Contigencia Then
            If Sefaz_Contigencia(UF) = "AN" Then
                Url_Servico = ""
            ElseIf Sefaz_Contigencia(UF) = "RS" Then
                Url_Servico = ""
            End If
        End If

        Return Url_Base & Url_Servico
    End Function

    ''' <summary>
    ''' Used for TpNFeConsultaProtocolo. Unlike the other builders, CE has a path here. Its base is
    ''' empty, though, so the value returned for CE is the bare string "NFeConsultaProtocolo4" with
    ''' no host.
    ''' </summary>
    Private Shared Function GetUrlConsultaNFCe(ByVal UF As MyEnum.C_UF, ByVal Ambiente As MyEnum.TP_Ambiente,
                                               ByVal Contigencia As Boolean) As String
        Dim Url_Servico As String
        Dim Url_Base As String = GetUrlBaseNFCe4G(UF, Ambiente)
        Select Case UF
            Case MyEnum.C_UF.AM : Url_Servico = "NfeConsulta4"
            Case MyEnum.C_UF.CE : Url_Servico = "NFeConsultaProtocolo4"
            Case MyEnum.C_UF.GO : Url_Servico = "NFeConsultaProtocolo4?wsdl"
            ' MG has a path in the authorization and inutilização builders but none here or in the
            ' status builder. Combined with its empty base, the result is an empty string.
            Case MyEnum.C_UF.MG : Url_Servico = ""
            Case MyEnum.C_UF.MS : Url_Servico = "NFeConsultaProtocolo4"
            Case MyEnum.C_UF.MT : Url_Servico = "NfeConsulta4"
            Case MyEnum.C_UF.PE : Url_Servico = ""
            Case MyEnum.C_UF.PR : Url_Servico = "NFeConsultaProtocolo4"
            Case MyEnum.C_UF.RS : Url_Servico = "NfeConsulta/NfeConsulta4.asmx"
            Case MyEnum.C_UF.SP : Url_Servico = "NFeConsultaProtocolo4.asmx"
            Case MyEnum.C_UF.PA, MyEnum.C_UF.MA_SVAN : Url_Servico = ""
            Case MyEnum.C_UF.RO_SVRS, MyEnum.C_UF.AC_SVRS, MyEnum.C_UF.RR_SVRS, MyEnum.C_UF.AP_SVRS, MyEnum.C_UF.TO_SVRS,
             MyEnum.C_UF.PI_SRVS, MyEnum.C_UF.RN_SVRS, MyEnum.C_UF.PB_SVRS, MyEnum.C_UF.AL_SVRS, MyEnum.C_UF.SE_SVRS,
             MyEnum.C_UF.BA, MyEnum.C_UF.ES, MyEnum.C_UF.RJ_SVRS, MyEnum.C_UF.SC_SVRS, MyEnum.C_UF.DF_SVRS : Url_Servico = "NfeConsulta/NfeConsulta4.asmx"
            Case Else : Return ""
        End Select
        If Contigencia Then
            If Sefaz_Contigencia(UF) = "AN" Then
                Url_Servico = ""
            ElseIf Sefaz_Contigencia(UF) = "RS" Then
                Url_Servico = "NfeConsulta4.asmx"
            End If
        End If

        Return Url_Base & Url_Servico
    End Function

    Private Shared Function GetUrlStatusServico(ByVal UF As MyEnum.C_UF, ByVal Ambiente As MyEnum.TP_Ambiente,
                                                ByVal Contigencia As Boolean) As String
        Dim Url_Servico As String
        Dim Url_Base As String = GetUrlBaseNFCe4G(UF, Ambiente)
        Select Case UF
            Case MyEnum.C_UF.AM : Url_Servico = "NfeStatusServico4"
            Case MyEnum.C_UF.CE : Url_Servico = ""
            Case MyEnum.C_UF.GO : Url_Servico = "NFeStatusServico4?wsdl"
            Case MyEnum.C_UF.MG : Url_Servico = ""
            Case MyEnum.C_UF.MS : Url_Servico = "NFeStatusServico4"
            Case MyEnum.C_UF.MT : Url_Servico = "NfeStatusServico4"
            Case MyEnum.C_UF.PE : Url_Servico = ""
            Case MyEnum.C_UF.PR : Url_Servico = "NFeStatusServico4"
            Case MyEnum.C_UF.RS : Url_Servico = "NfeStatusServico/NfeStatusServico4.asmx"
            Case MyEnum.C_UF.SP : Url_Servico = "NFeStatusServico4.asmx"
            Case MyEnum.C_UF.PA, MyEnum.C_UF.MA_SVAN : Url_Servico = ""
            Case MyEnum.C_UF.RO_SVRS, MyEnum.C_UF.AC_SVRS, MyEnum.C_UF.RR_SVRS, MyEnum.C_UF.AP_SVRS, MyEnum.C_UF.TO_SVRS,
             MyEnum.C_UF.PI_SRVS, MyEnum.C_UF.RN_SVRS, MyEnum.C_UF.PB_SVRS, MyEnum.C_UF.AL_SVRS, MyEnum.C_UF.SE_SVRS,
             MyEnum.C_UF.BA, MyEnum.C_UF.ES, MyEnum.C_UF.RJ_SVRS, MyEnum.C_UF.SC_SVRS, MyEnum.C_UF.DF_SVRS : Url_Servico = "NfeStatusServico/NfeStatusServico4.asmx"
            Case Else : Return ""
        End Select
        ' As in the protocol lookup, code "RS" swaps in a folderless file name,
        ' "NfeStatusServico4.asmx". Code "AN" clears the path, and any other code keeps the
        ' state's normal path.
        If Contigencia Then
            If Sefaz_Contigencia(UF) = "AN" Then
                Url_Servico = ""
            ElseIf Sefaz_Contigencia(UF) = "RS" Then
                Url_Servico = "NfeStatusServico4.asmx"
            End If
        End If

        Return Url_Base & Url_Servico
    End Function
End Class
