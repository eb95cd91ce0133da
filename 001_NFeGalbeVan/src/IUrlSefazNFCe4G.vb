''' <summary>
''' Declares four String lookups keyed by UF and environment. Only GetUrlChave also takes an Integer
''' VersaoQrCode.
''' </summary>
Public Interface IUrlSefazNFCe4G
    Function GetUrlChave(ByVal UF As MyEnum.C_UF, ByVal Ambiente As MyEnum.TP_Ambiente, ByVal VersaoQrCode As Integer) As String
    Function GetUrlQRCode(ByVal UF As MyEnum.C_UF, ByVal Ambiente As MyEnum.TP_Ambiente) As String
    Function GetUrlBaseV1(ByVal UF As MyEnum.C_UF, ByVal Ambiente As MyEnum.TP_Ambiente) As String
    Function GetUrlBaseV2(ByVal UF As MyEnum.C_UF, ByVal Ambiente As MyEnum.TP_Ambiente) As String
End Interface
