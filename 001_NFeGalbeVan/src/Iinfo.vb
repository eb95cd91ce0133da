''' <summary>
''' Declares a single parameterless method, VersaoDLL, that returns a String.
''' </summary>
Public Interface Iinfo
    Function VersaoDLL() As String
End Interface
