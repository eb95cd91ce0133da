''' <summary>
''' Declares one parameterless method, CarregaNome, that returns a String.
''' </summary>
Public Interface IPegaCertificadoA3
    Function CarregaNome() As String
End Interface
