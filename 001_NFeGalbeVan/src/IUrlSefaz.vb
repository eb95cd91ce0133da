''' <summary>
''' Declares GetUrl, which maps a UF and environment pair to a String.
''' </summary>
Public Interface IUrlSefaz
    Function GetUrl(ByVal UF As MyEnum.C_UF, ByVal Ambiente As MyEnum.TP_Ambiente) As String
End Interface
