''' <summary>
''' Sets the process-wide TLS versions for later connections: PE allows TLS 1.2, 1.1 and 1.0, and
''' every other UF only TLS 1.2.
''' </summary>
Public Class ProtocoloWeb

    Public Shared Sub GetTipoProtocolo(UF As MyEnum.C_UF)

        If UF = MyEnum.C_UF.PE Then
            Net.ServicePointManager.SecurityProtocol = Net.SecurityProtocolType.Tls12 Or Net.SecurityProtocolType.Tls11 Or Net.SecurityProtocolType.Tls
        Else
            Net.ServicePointManager.SecurityProtocol = Net.SecurityProtocolType.Tls12
        End If

    End Sub

End Class
