''' <summary>
''' Declares a signing call that takes an XML file path, a URI type and A1 or A3 certificate data,
''' and reports back through its Boolean result, MsgErro and DigVal.
''' </summary>
Public Interface IAssina
    Function Assinar(ByVal ArquivoXml As String, TUri As NFe_GalbeVan.TipoUri, TPCertiticado As NFe_GalbeVan.TipoCertificado,
                     ArquivoCertficado_A1 As String, SenhaCertificado_A1 As String, NomeCertificado_A3 As String, _
                     ByVal IdLiberacao As String) As Boolean

    Property MsgErro() As String
    Property DigVal As String
End Interface
