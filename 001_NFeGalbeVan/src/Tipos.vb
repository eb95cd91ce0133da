' Defines the shared enums. With Option Strict On, assigning an Integer to one of them needs an
' explicit conversion.
Option Explicit On
Option Strict On

Public Enum TipoCertificado
    A1 = 1
    A3 = 2
End Enum

Public Enum TipoUri
    infCanc = 1
    infNFe = 2
    infInut = 3
    infDPEC = 4
    infEventos = 5
End Enum

Public Enum T_DOC
    CNPJ = 1
    CPF = 2
    IE = 3
End Enum

''' <summary>
''' NFe_Layout and TP_Validacao start at 0, so a default zero is a valid member only for these two
''' enums.
''' </summary>
Public Enum NFe_Layout
    v1G = 0
    v2G = 1
    v3G = 2
    v4G = 3
End Enum

Public Enum TP_Validacao
    NFe = 0
    Lote = 1
    StatusServico = 2
    Cabecalho = 3
    ProcNFe = 4
    ProcNFe_Cancelada = 5
    DPEC = 6
    CCe = 7
End Enum
