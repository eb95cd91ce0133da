''' <summary>
''' NFC-e service status, layout 4.00: the same call as NFeStatus4G.WS_NfeStatus4G, on the NFC-e
''' proxy and address.
''' </summary>
<Runtime.InteropServices.ClassInterface(Runtime.InteropServices.ClassInterfaceType.None)> Public Class WS_NfceStatus4G
    Implements INFCeStatus4G
    ''' <summary>
    ''' The same result fields as WS_NfeStatus4G, filled by name by the shared Consultar. They are
    ''' not cleared between calls, so a failed call can leave older values behind.
    ''' </summary>
    Dim mvarCstat As String
    Dim mvarMsgRetorno As String
    Dim mvarAmbiente As String
    Dim mvarMsgErro As String
    ''' <summary>
    ''' This is set as soon as the certificate loads, before the request is sent.
    ''' </summary>
    Dim mvarVencimento_Certificado As String
    Dim mvarstrVersao As String
    Dim mvarcUF As String
    ''' <summary>
    ''' This holds the day-first dd/MM/yyyy HH:mm:ss text built by Consultar.
    ''' </summary>
    Dim mvardhRecbto As String
    Dim mvartMed As String
    ''' <summary>
    ''' This field exists only in the NFC-e class. Consultar fills it because Status is an
    ''' INFCeStatus4G, with the last six characters of dhRecbto, such as "-03:00".
    ''' </summary>
    Dim mvarUTC As String

    Property strVersao() As String Implements INFCeStatus4G.strVersao
        Get
            strVersao = mvarstrVersao
        End Get
        Set(value As String)
            mvarstrVersao = value
        End Set
    End Property
    Property codUF() As String Implements INFCeStatus4G.codUF
        Get
            codUF = mvarcUF
        End Get
        Set(value As String)
            mvarcUF = value
        End Set
    End Property

    Property dhRecbto() As String Implements INFCeStatus4G.dhRecbto
        Get
            dhRecbto = mvardhRecbto
        End Get
        Set(value As String)
            mvardhRecbto = value
        End Set
    End Property

    Property tMed() As String Implements INFCeStatus4G.tMed
        Get
            tMed = mvartMed
        End Get
        Set(value As String)
            mvartMed = value
        End Set
    End Property
    Property Vencimento_Certificado() As String Implements INFCeStatus4G.Vencimento_Certificado
        Get
            Vencimento_Certificado = mvarVencimento_Certificado
        End Get
        Set(value As String)
            mvarVencimento_Certificado = value
        End Set
    End Property
    Property MsgErro() As String Implements INFCeStatus4G.MsgErro
        Get
            MsgErro = mvarMsgErro
        End Get
        Set(value As String)
            mvarMsgErro = value
        End Set
    End Property
    Property strAmbiente() As String Implements INFCeStatus4G.strAmbiente
        Get
            strAmbiente = mvarAmbiente
        End Get
        Set(value As String)
            mvarAmbiente = value
        End Set
    End Property

    Property MsgRetorno() As String Implements INFCeStatus4G.MsgRetorno
        Get
            MsgRetorno = mvarMsgRetorno
        End Get
        Set(value As String)
            mvarMsgRetorno = value
        End Set
    End Property

    Property Cstat() As String Implements INFCeStatus4G.Cstat
        Get
            Cstat = mvarCstat
        End Get

        Set(value As String)
            mvarCstat = value
        End Set
    End Property
    ''' <summary>
    ''' This stays unset when the reply has no dhRecbto, because the shared Consultar skips optional
    ''' fields that fail to read.
    ''' </summary>
    Property UTC() As String Implements INFCeStatus4G.UTC
        Get
            UTC = mvarUTC
        End Get
        Set(value As String)
            mvarUTC = value
        End Set
    End Property
    ''' <summary>
    ''' Returns True once the reply was read into the properties; False with MsgErro set otherwise.
    ''' </summary>
    Function StatusServico(ByVal UF As MyEnum.C_UF,
                              ByVal Ambiente As MyEnum.TP_Ambiente,
                              ByVal TpCertificado As TipoCertificado,
                              ByVal ArquivoCertificado_A1 As String,
                              ByVal SenhaCertificado_A1 As String,
                              ByVal NomeCertificado_A3 As String,
                              ByVal Contigencia As Boolean,
                              ByVal AlertaCertificado As Boolean
        ) As Boolean Implements INFCeStatus4G.StatusServico
        ' The service type is the NFe status service, but the address comes from the NFC-e table.
        ' Consultar writes into this instance through late binding, so every property it sets must
        ' keep the same name here.
        Return NFeStatus4G.WS_NfeStatus4G.Consultar(Me,
                                                    EnderecoWSNFCe.GetEnderecoWsNFCe(MyEnum.TpServico.TpNFeStatusServico, Ambiente, UF, Contigencia),
                                                    UF, Ambiente, TpCertificado, ArquivoCertificado_A1, SenhaCertificado_A1, NomeCertificado_A3, AlertaCertificado)
    End Function
End Class
