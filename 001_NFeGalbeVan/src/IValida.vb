''' <summary>
''' Declares three Boolean checks on an XML file path. ValidaNFeXml also takes a schema folder, a
''' log path, a TP_Validacao and an NFe_Layout.
''' </summary>
Public Interface IValida
    Function ValidaNFeXml(ByVal ArquivoXml As String, ByVal PastaSchema As String, ByVal CaminhoArquivoLog As String, ByVal Tipo As TP_Validacao, ByVal Layout As NFe_Layout) As Boolean
    Function Valida_Assinatura(ByVal ArquivoXml As String) As Boolean
    Function Valida_DigVal(ByVal ArquivoXml As String) As Boolean
End Interface
