''' <summary>
''' STAND-IN for the device licence decoder. The licence code's format is the maker's and is not
''' part of this program, so this stand-in refuses every code: Decrypt always throws, and
''' C_Machine counts the device as unlicensed.
''' </summary>
Public Class HexEncrypt
    Public Function Decrypt(ByVal SN_Code As String) As String
        Throw New NotSupportedException("The device licence code cannot be checked here.")
    End Function
End Class
