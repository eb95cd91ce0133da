Public Class ProtocoloWeb

    ''' <summary>
    ''' This sets the protocol for the whole process, so call it before connecting to each UF. It
    ''' returns the protocol set.
    ''' </summary>
    Public Shared Function GetTipoProtocolo(UF As MyEnum.C_UF) As Net.SecurityProtocolType

        If UF = MyEnum.C_UF.PE Then
            ' PE also accepts TLS 1.0 and 1.1.
            Net.ServicePointManager.SecurityProtocol = Net.SecurityProtocolType.Tls12 Or Net.SecurityProtocolType.Tls11 Or Net.SecurityProtocolType.Tls
        Else
            Net.ServicePointManager.SecurityProtocol = Net.SecurityProtocolType.Tls12
        End If
        Return Net.ServicePointManager.SecurityProtocol
    End Function

End Class
