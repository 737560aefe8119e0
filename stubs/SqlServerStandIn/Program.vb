' STAND-IN for Microsoft SQL Server, for running and testing GALROVIK where no SQL Server can be had.
' It listens on the loopback address, speaks the TDS 7.4 protocol that SqlClient uses, and hands
' each T-SQL statement, rewritten where SQLite's dialect differs, to one SQLite file per database.
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

Module Program
    Public DataFolder As String
    Public LoginUser As String
    Public LoginPassword As String
    Public SchemaFile As String

    ''' <summary>
    ''' Arguments: port, data folder, user, password, schema script run on each new database.
    ''' </summary>
    Sub Main(ByVal args As String())
        If args.Length < 5 Then
            Console.Error.WriteLine("usage: SqlServerStandIn.exe PORT DATA_FOLDER USER PASSWORD SCHEMA_SQL")
            Environment.Exit(2)
        End If
        DataFolder = args(1)
        LoginUser = args(2)
        LoginPassword = args(3)
        SchemaFile = args(4)
        Directory.CreateDirectory(DataFolder)
        Dim Listener As New TcpListener(IPAddress.Loopback, Integer.Parse(args(0)))
        Listener.Start()
        Console.WriteLine("SQL Server stand-in listening on 127.0.0.1:" & args(0))
        Do
            Dim Session As New TdsSession(Listener.AcceptTcpClient())
            Dim Worker As New Thread(AddressOf Session.Run)
            Worker.IsBackground = True
            Worker.Start()
        Loop
    End Sub
End Module
