Option Strict Off
Option Explicit On

Namespace n_PegaCertificadoA3
Public Interface IPegaCertificadoA3
    ''' <summary>
    ''' Takes no arguments, so its String result depends only on the implementer.
    ''' </summary>
    Function CarregaNome() As String
End Interface
End Namespace
