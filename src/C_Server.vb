''' <summary>
''' Resolves a device serial number to its database name and connection string from REG_Machine rows
''' with Status=1. Each complete result is cached in a Shared dictionary used by every instance, and
''' the constructor creates that dictionary on first use.
''' </summary>
Public Class C_Server
    Public SN_Number As String
    Public TDBName As String
    Public C_ConStr As String = ""
    Private Shared MemSN As Dictionary(Of String, C_Server)
    Public Sub New()
        If MemSN Is Nothing Then MemSN = New Dictionary(Of String, C_Server)
    End Sub
    Public Function CheckMachineREG(SN As String) As C_Server
        ' A hit returns the cached object rather than Me, so callers must use the return value.
        If MemSN.ContainsKey(SN) Then
            Return MemSN.Item(SN)
        End If
        SN_Number = ""
        TDBName = ""
        C_ConStr = ""


        Dim rs As IDataReader
        Dim cmdConnDB As New connExecute(xConMicrosoftDataBase)
        Try
            cmdConnDB.Open()
            rs = cmdConnDB.ExecuteReader("select * from REG_Machine Where SN='" & Replace(SN, "'", "''") & "' and Status=1 ", Nothing, CommandBehavior.Default)
            ' If several rows match, the last one read wins.
            Do While rs.Read
                TDBName = rs("TDBName") & ""
                C_ConStr = "server=" & rs("ServerName") & "" & ";database=" & rs("TDBName") & "" & ";uid=" & rs("UserID") & "" & ";pwd=" & rs("PWD") & "" & ";application name=TigerWebServer_app"
                SN_Number = SN
            Loop
            rs.Close()
            cmdConnDB.Close()
            ' A copy is cached, so a later lookup on this instance leaves the entry for SN as it is.
            If SN <> "" And TDBName <> "" And C_ConStr <> "" Then MemSN.Add(SN, New C_Server With {.SN_Number = SN, .TDBName = TDBName, .C_ConStr = C_ConStr})
        Catch ex As Exception
            cmdConnDB.Close()
        End Try


        ' With no match or an error the fields are blank, so callers test TDBName or C_ConStr for
        ' empty.
        Return Me
    End Function

End Class
