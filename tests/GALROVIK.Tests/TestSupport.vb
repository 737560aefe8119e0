Imports System.Data.SqlClient
Imports System.Net
Imports System.Net.Sockets
Imports Microsoft.Win32

''' <summary>
''' What the tests share: the SQL Server stand-in that the test command starts (its port in
''' GALROVIK_SQL_PORT), the settings in the registry, and a main window that is never shown.
''' </summary>
Module TestSupport
    Public ReadOnly SqlPort As String = If(Environment.GetEnvironmentVariable("GALROVIK_SQL_PORT"), "14330")
    Public Const SqlUser As String = "sa"
    Public Const SqlPassword As String = "Stand-in#1"
    Private Serial As Integer = 0
    Private mMain As Mainserver

    Public ReadOnly Property Main As Mainserver
        Get
            If mMain Is Nothing Then mMain = New Mainserver
            Return mMain
        End Get
    End Property

    ''' <summary>
    ''' A name not used before in this run, for a database or a device serial.
    ''' </summary>
    Public Function Unique(ByVal Prefix As String) As String
        Serial += 1
        Return Prefix & Process.GetCurrentProcess().Id & "x" & Serial
    End Function

    Public Function NewSerial() As String
        Serial += 1
        Return (3383154200000L + (Process.GetCurrentProcess().Id Mod 1000) * 100 + Serial).ToString()
    End Function

    ''' <summary>
    ''' Saves Software\Tiger\ZK as the settings dialog does, pointing at the stand-in.
    ''' </summary>
    Public Sub SaveSettings(ByVal Database As String, Optional ByVal Password As String = SqlPassword)
        Dim Key As RegistryKey = Registry.LocalMachine.CreateSubKey("Software\Tiger\ZK")
        Key.SetValue("ServerName", "127.0.0.1," & SqlPort)
        Key.SetValue("DatabaseName", Database)
        Key.SetValue("UserID", SqlUser)
        Key.SetValue("Password", "#" & New MyCrypt().Encrypt(Password))
        Key.SetValue("TypeDatabase", "1")
    End Sub

    Public Function ConStr(ByVal Database As String) As String
        Return "server=127.0.0.1," & SqlPort & ";database=" & Database & ";uid=" & SqlUser & ";pwd=" & SqlPassword
    End Function

    ''' <summary>
    ''' A new database prepared as the start prepares the registry's database when it is the only
    ''' one, with optional ZFM_ConfigServer, ZFM_Case and ZFP_ExportFormat rows.
    ''' </summary>
    Public Function NewDatabase(Optional ByVal Setup As String = "") As C_DataBase
        ForgetDatabases()
        Dim Name As String = Unique("T")
        SaveSettings(Name)
        Assert.False(LoadRegisty())
        If Setup <> "" Then Exec(Name, Setup)
        Main.CreateTable(ModulClass.xConRegisty)
        Return New C_DataBase(Main).CheckDataBase(Name, ModulClass.xConRegisty)
    End Function

    ''' <summary>
    ''' Empties the program's list of prepared databases, as before a start with one database.
    ''' </summary>
    Public Sub ForgetDatabases()
        Dim Unused As New C_DataBase(Main)
        C_DataBase.MemDB.Clear()
    End Sub

    Public Sub Exec(ByVal Database As String, ByVal Sql As String)
        Using Conn As New SqlConnection(ConStr(Database))
            Conn.Open()
            Call New SqlCommand(Sql, Conn).ExecuteNonQuery()
        End Using
    End Sub

    Public Function Rows(ByVal Database As String, ByVal Sql As String) As DataTable
        Dim Table As New DataTable
        Using Adapter As New SqlDataAdapter(Sql, ConStr(Database))
            Adapter.Fill(Table)
        End Using
        Return Table
    End Function

    Public Function Scalar(ByVal Database As String, ByVal Sql As String) As Object
        Return Rows(Database, Sql).Rows(0)(0)
    End Function

    ''' <summary>
    ''' A device request as the time clock writes it: the header ended by a blank line, then the body.
    ''' </summary>
    Public Function Request(ByVal Method As String, ByVal Path As String, Optional ByVal Body As String = "") As String
        Dim Text As String = Method & " " & Path & " HTTP/1.1" & vbCrLf & "Host: 127.0.0.1" & vbCrLf & "User-Agent: iClock Proxy/1.09" & vbCrLf
        If Method = "POST" Then Text &= "Content-Length: " & Encoding.UTF8.GetByteCount(Body) & vbCrLf
        Return Text & vbCrLf & Body
    End Function

    ''' <summary>
    ''' Hands a request to Client_Tcp.Analysis as Tcp_Socket does, over a loopback socket, and
    ''' returns what the device would read back.
    ''' </summary>
    Public Function Analyse(ByVal Raw() As Byte) As String
        Dim Listener As New TcpListener(IPAddress.Loopback, 0)
        Listener.Start()
        Using Device As New TcpClient
            Device.Connect(IPAddress.Loopback, CType(Listener.LocalEndpoint, IPEndPoint).Port)
            Dim Server As Socket = Listener.AcceptSocket()
            Listener.Stop()
            Dim Tcp As New Client_Tcp(Main)
            Tcp.mySocket = Server
            Tcp.Analysis(Raw)
            Server.Close()
            Return New IO.StreamReader(Device.GetStream(), Encoding.UTF8).ReadToEnd()
        End Using
    End Function

    Public Function Analyse(ByVal Text As String) As String
        Return Analyse(Encoding.UTF8.GetBytes(Text))
    End Function

    Public Function ListText() As String
        Return String.Join(vbLf, Main.ListBox1.Items.Cast(Of Object).Select(Function(o) o.ToString()))
    End Function
End Module

Module TestNetwork
    Public Function FreePort() As Integer
        Dim Listener As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        Listener.Start()
        Dim Port As Integer = CType(Listener.LocalEndpoint, Net.IPEndPoint).Port
        Listener.Stop()
        Return Port
    End Function

    ''' <summary>
    ''' Sends a request to the program's listening port as a device does and reads the reply.
    ''' </summary>
    Public Function SendToPort(ByVal Port As Integer, ByVal Text As String) As String
        Using Device As New Net.Sockets.TcpClient("127.0.0.1", Port)
            Dim Data() As Byte = Encoding.UTF8.GetBytes(Text)
            Device.GetStream().Write(Data, 0, Data.Length)
            Device.ReceiveTimeout = 15000
            Return New IO.StreamReader(Device.GetStream(), Encoding.UTF8).ReadToEnd()
        End Using
    End Function

    ''' <summary>
    ''' Waits, handling the window's messages, until Condition holds.
    ''' </summary>
    Public Sub WaitFor(ByVal Condition As Func(Of Boolean))
        For i As Integer = 1 To 100
            If Condition() Then Return
            Application.DoEvents()
            Threading.Thread.Sleep(100)
        Next
        Assert.True(Condition())
    End Sub
End Module
