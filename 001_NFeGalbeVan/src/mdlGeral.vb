''' <summary>
''' The part of mdlGeral that only NFe_GalbeVan calls; the rest is compiled from Ws_Eventos.
''' </summary>
Partial Module mdlGeral

    ''' <summary>
    ''' Returns the national contingency service that serves the UF: "AN" (SVC-AN) or "RS" (SVC-RS).
    ''' </summary>
    Public Function Sefaz_Contigencia(ByVal UF As MyEnum.C_UF) As String
        Select Case UF
            Case MyEnum.C_UF.AM, MyEnum.C_UF.BA, MyEnum.C_UF.CE, MyEnum.C_UF.GO, MyEnum.C_UF.MA_SVAN, MyEnum.C_UF.MS,
                 MyEnum.C_UF.MT, MyEnum.C_UF.PA, MyEnum.C_UF.PE, MyEnum.C_UF.PI_SRVS, MyEnum.C_UF.PR
                Return "RS"
            Case Else
                Return "AN"
        End Select
    End Function

End Module
