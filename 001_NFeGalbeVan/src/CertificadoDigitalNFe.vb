Imports System.IO
Imports System.Security.Cryptography.X509Certificates

''' <summary>
''' Loads the certificate that signs and authenticates the requests: an A1 file with its password,
''' or an A3 certificate from the user's MY store, picked in a dialog or found by subject name.
''' </summary>
Public Class CertificadoDigitalNFe

    ''' <summary>
    ''' Returns the certificate, or Nothing with MsgErro set. With AlertaCertificado an expired
    ''' certificate is refused, and one with 15 days or fewer left shows a warning.
    ''' </summary>
    Public Shared Function GetCertificadoDigital(ByVal TpCertificado As TipoCertificado,
                                                 ByVal ArquivoCertificado_A1 As String,
                                                 ByVal SenhaCertificado_A1 As String,
                                                 ByVal NomeCertificado_A3 As String,
                                                 ByVal AlertaCertificado As Boolean,
                                                 ByRef MsgErro As String) As X509Certificate2
        ' Stays Nothing when TpCertificado matches neither branch.
        Dim Cert As X509Certificate2 = Nothing

        Try
            If TpCertificado = TipoCertificado.A1 Then
                ' Checking for the file first gives a message that names the missing path, instead
                ' of the constructor's exception text.
                If Not File.Exists(ArquivoCertificado_A1) Then
                    MsgErro = "Arquivo de Certificado não Encontrado (" & ArquivoCertificado_A1 & ")"
                    Return Nothing
                End If
                ' A wrong password or an unreadable file throws here, and the Catch below turns
                ' that into MsgErro.
                Cert = New X509Certificate2(ArquivoCertificado_A1, SenhaCertificado_A1)
            ElseIf TpCertificado = TipoCertificado.A3 Then
                Dim objStore As New X509Store("MY", StoreLocation.CurrentUser)
                ' With OpenExistingOnly the MY store is not created when it is absent, so opening
                ' fails into the Catch instead.
                objStore.Open(OpenFlags.OpenExistingOnly)

                ' The store is narrowed in two steps: certificates valid at this moment, then
                ' those whose key usage includes DigitalSignature. With False as the last
                ' argument, certificates whose chain does not validate are kept.
                Dim objCertCol As X509Certificate2Collection = objStore.Certificates.Find(X509FindType.FindByTimeValid, DateTime.Now, False)
                objCertCol = objCertCol.Find(X509FindType.FindByKeyUsage, X509KeyUsageFlags.DigitalSignature, False)

                ' An empty name lets the user pick one from the filtered certificates; any other
                ' name must match a subject.
                If NomeCertificado_A3 = "" Then
                    ' With SingleSelection the dialog returns one certificate, or an empty
                    ' collection when the user cancels.
                    objCertCol = X509Certificate2UI.SelectFromCollection(objCertCol,
                                                                         "Certificado(s) Digital(is) disponível(is)",
                                                                         "Selecione o Certificado Digital para uso no Mycommerce",
                                                                         X509SelectionFlag.SingleSelection)
                    If objCertCol.Count = 0 Then
                        MsgErro = "Nenhum Certificado foi escolhido"
                        Return Nothing
                    End If
                Else
                    ' Only certificates that passed both filters above can match this subject
                    ' distinguished name.
                    objCertCol = objCertCol.Find(X509FindType.FindBySubjectDistinguishedName, NomeCertificado_A3, False)
                    If objCertCol.Count = 0 Then
                        MsgErro = "O Certificado informado: " & vbCrLf & "**//" & vbCrLf & NomeCertificado_A3 & vbCrLf & "**//" & vbCrLf & "É Inválido"
                        Return Nothing
                    End If
                End If
                ' When several certificates match, the first one in the collection is used.
                Cert = objCertCol.Item(0)
                objStore.Close()
            End If

            If AlertaCertificado Then
                If Cert.NotAfter < Now Then
                    MsgErro = "O seu Certificado Expirou em " & Cert.GetExpirationDateString
                    Return Nothing
                End If
                ' The warning only informs: after it is dismissed, the certificate is still
                ' returned. For example, with NotAfter ten days ahead the box shows "Restam 10
                ' Dia(s)".
                If DateDiff(DateInterval.Day, Now, Cert.NotAfter) <= 15 Then
                    MsgBox("Atenção a Validade do seu Certificado Digital irá Expirar em " & vbCrLf & Cert.GetExpirationDateString & " > Restam " & DateDiff(DateInterval.Day, Now, Cert.NotAfter) & " Dia(s)" & vbCrLf & vbCrLf & "Entrar em Contato com a Certificadora:" & vbCrLf & Cert.Issuer & vbCrLf & "e Solicitar a Renovação",
                           MsgBoxStyle.Exclamation, "Atenção")
                End If
            End If
        Catch ex As Exception
            ' Any exception from loading, the store or the dialog ends here as Nothing, with
            ' MsgErro holding the exception text.
            MsgErro = ex.Message
            Return Nothing
        End Try

        Return Cert
    End Function

End Class
