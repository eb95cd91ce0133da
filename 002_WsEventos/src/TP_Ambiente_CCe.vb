' Declares the enums shared by the service components: environment, certificate kind, validation
' kind and state. Their numeric values are written into request fields through CInt.
Option Strict Off
Option Explicit On

''' <summary>
''' Consultar writes these values, 1 or 2, as tpAmb.
''' </summary>
Public Enum TP_Ambiente_CCe As Integer
        Producao = 1
        Homologacao = 2
    End Enum

    Public Enum TipoUri As Integer
        Carta_Correcao = 1
    End Enum

    Public Enum TipoCertificado_CCe As Integer
        A1 = 1
        A3 = 2
    End Enum

    Public Enum TP_Validacao As Integer
        CCe_NFe = 1
        Lote_CCe = 2
        Proc_Evento = 3
        ConsultaNFeDest = 4
        Manifestacao = 5
        CCe_CTe = 6
        Lote_CCe_CTe = 7
        Proc_Evento_CTe = 8
    End Enum

    ''' <summary>
    ''' Values are numeric state codes; Consultar sends SP as cUFAutor 35.
    ''' </summary>
    Public Enum C_UF_CCe As Integer
        AC_SVRS = 12
        AP_SVRS = 16
        AM = 13
        BA = 29
        CE = 23
        DF_SVRS = 53
        ES_SVRS = 32
        GO = 52
        MA_SVAN = 21
        MT = 51
        MS = 50
        MG = 31
        PA_SVAN = 15
        PB_SVRS = 25
        PR = 41
        PE = 26
        RJ_SVRS = 33
        RN_SVAN = 24
        RS = 43
        RO_SVRS = 11
        SC_SVRS = 42
        SP = 35
    End Enum
