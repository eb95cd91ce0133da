Public Class MyEnum
    ''' <summary>
    ''' Values are the cUF codes described below, so they must not be renumbered. Routing goes by
    ''' value; the _SVRS and _SVAN suffixes are only part of the names.
    ''' </summary>
    Public Enum C_UF As Int32

        'Código numérico (cUF):
        'Os dois primeiros dígitos do código de município do emitente, fato gerador ou destinatário.
        'Tabela de códigos a serem usados

        AC_SVRS = 12
        AP_SVRS = 16
        AL_SVRS = 27
        AM = 13
        ''' <summary>
        ''' AP repeats 16 from AP_SVRS, and ES_SVRS repeats 32 from ES. Each pair is one value, so
        ''' comparisons and Select Case cannot tell the names apart, and ToString may return either
        ''' name.
        ''' </summary>
        AP = 16
        BA = 29
        CE = 23
        ES = 32
        ES_SVRS = 32
        PR = 41
        SP = 35
        MS = 50
        MT = 51
        MG = 31
        PA = 15
        PB_SVRS = 25
        PE = 26
        PI_SRVS = 22
        RJ_SVRS = 33
        RN_SVRS = 24
        RS = 43
        RO_SVRS = 11
        RR_SVRS = 14
        SC_SVRS = 42
        SE_SVRS = 28
        TO_SVRS = 17
        DF_SVRS = 53
        GO = 52
        MA_SVAN = 21

    End Enum

    ''' <summary>
    ''' Only 0 and 2 through 5 have addresses in EnderecoWsNFe.
    ''' </summary>
    Public Enum TpServico As Int32

        ''' <summary>
        '''     Envia lote de uma ou mais NFes para autorização por parte da SEFAZ
        ''' </summary>
        TpNFeAutorizacao = 0

        ''' <summary>
        ''' Consulta o cadastro de contribuintes com base em alguns dados cadastrais
        ''' </summary>
        TpNFeConsultaCadastro = 1

        ''' <summary>
        ''' Consulta NF’s através de algumas informações chaves
        ''' </summary>
        TpNFeConsultaProtocolo = 2

        ''' <summary>
        ''' Inutiliza uma numeração de NF
        ''' </summary>
        TpNFeInutilizacao = 3

        ''' <summary>
        ''' Consulta resultado do processamento do lote de NFes transmitido para autorização
        ''' </summary>
        TpNFeRetAutorizacao = 4

        ''' <summary>
        ''' Consulta status do serviço de autorização para envio do mesmo
        ''' </summary>
        TpNFeStatusServico = 5

        ''' <summary>
        ''' Recepção de eventos da NFe
        ''' </summary>
        TpRecepcaoEvento = 6

    End Enum

    'Tipos de Ambiente: 1=Produção; 2=Homologação
    Public Enum TP_Ambiente As Integer
        ''' <summary>
        ''' Values follow the tpAmb coding noted above, so keep them at 1 and 2.
        ''' </summary>
        Homologacao = 2
        Producao = 1
    End Enum

End Class
