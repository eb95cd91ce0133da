' Declares one Boolean check of an XML file against a schema folder, with the kind of check chosen
' by TP_Validacao.
Option Strict Off
Option Explicit On

Public Interface IValida
    Function ValidaXml(ByVal ArquivoXml As String, ByVal PastaSchema As String, _
                       ByVal CaminhoArquivoLog As String, _
                       ByVal Tipo As TP_Validacao) As Boolean
End Interface
