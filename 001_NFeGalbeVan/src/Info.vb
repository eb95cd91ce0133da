''' <summary>
''' With no automatic class interface, COM clients reach this class only through Iinfo.
''' </summary>
<Runtime.InteropServices.ClassInterface(Runtime.InteropServices.ClassInterfaceType.None)>
Public Class Info
    Implements Iinfo

    ''' <summary>
    ''' The version of this library's own assembly (not of the program that loads it).
    ''' </summary>
    Public Function VersaoDLL() As String Implements Iinfo.VersaoDLL
        Return Reflection.Assembly.GetExecutingAssembly().GetName().Version.ToString()
    End Function
End Class
