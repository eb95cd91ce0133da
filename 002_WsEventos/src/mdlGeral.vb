Imports System.IO
Imports System.IO.Compression

Module mdlGeral

    'Escreve arquivo de LOG para acompanhamento do processo de Transição
    Public Sub EscreveLog(ByVal Texto As String, ByVal ArquivoLog As String)
        Dim oWrite As StreamWriter

        ' CreateText starts a new file and AppendText extends an existing one, so messages
        ' accumulate across calls; Close flushes and releases the file each time.
        If Not File.Exists(ArquivoLog) Then
            oWrite = File.CreateText(ArquivoLog)
        Else
            oWrite = File.AppendText(ArquivoLog)
        End If

        oWrite.WriteLine(Texto)
        oWrite.Close()
    End Sub

    ''' <summary>
    ''' Removes only these six characters; spaces, letters and other symbols stay, e.g.
    ''' 12.345.678/9012-34 becomes 12345678901234.
    ''' </summary>
    Public Function RemoveNaoNumericos(ByVal Texto As String) As String
        Texto = Replace(Texto, ".", "")
        Texto = Replace(Texto, "-", "")
        Texto = Replace(Texto, "/", "")
        Texto = Replace(Texto, "_", "")
        Texto = Replace(Texto, "'", "")
        Texto = Replace(Texto, """", "")
        Return Texto
    End Function

    'funcao que gera o codigo de liberacao
    Public Function CodigoLiberacao(ByVal CNPJ As String) As String
        Dim Codigo As String

        ' Nothing is stripped here, so a formatted CNPJ fails this length test and yields an empty
        ' result.
        If Len(CNPJ) <> 14 Then
            Return ""
        Else
            ' Takes 15 digits from fixed positions, reusing position 13: for 12345678901234 the
            ' pieces are 34, 23, 34, 6789012 and 45, giving 342334678901245.
            Codigo = Mid(CNPJ, 3, 2)
            Codigo = Codigo & Mid(CNPJ, 12, 2)
            Codigo = Codigo & Mid(CNPJ, 13, 2)
            Codigo = Codigo & Mid(CNPJ, 6, 7)
            Codigo = Codigo & Mid(CNPJ, 4, 2)

            ' The string is converted to a number for each division and back to text after it.
            Codigo = Codigo / 2012
            Codigo = Codigo / 9
            Codigo = Codigo / 1032

            ' Removes commas from the number's text form, such as a decimal comma.
            Codigo = Replace(Codigo, ",", "")

            Return Codigo
        End If
    End Function
    Public Function CodigoLiberacao_Manifestacao(ByVal CNPJ As String) As String
        Dim Codigo As String

        'eliminando os caracteres indesejaveis do CNPJ
        CNPJ = RemoveNaoNumericos(CNPJ)

        If Len(CNPJ) <> 14 Then
            Return ""
        Else
            Codigo = Mid(CNPJ, 3, 2)
            Codigo = Codigo & Mid(CNPJ, 12, 2)
            Codigo = Codigo & Mid(CNPJ, 13, 2)
            Codigo = Codigo & Mid(CNPJ, 6, 7)
            Codigo = Codigo & Mid(CNPJ, 4, 2)

            Codigo = Codigo / 2013
            Codigo = Codigo / 8
            Codigo = Codigo / 1031

            Codigo = Replace(Codigo, ",", "")

            Return Codigo
        End If
    End Function

    ''' <summary>
    ''' Decodes Base64, gunzips the bytes and reads them as text; invalid Base64 or non-gzip data
    ''' throws.
    ''' </summary>
    Public Function unzipResult(ByVal input As String) As String
        unzipResult = Nothing
        Dim arrResult As Byte() = System.Convert.FromBase64String(input)
        Using srcStream As New MemoryStream(arrResult)
            Using dstStream As New GZipStream(srcStream, CompressionMode.Decompress)
                Using rdr As New StreamReader(dstStream)
                    Return rdr.ReadToEnd()
                End Using
            End Using
        End Using
    End Function

End Module
