Imports System.Net.Sockets
Imports System.Numerics

''' <summary>
''' One client connection: reads TDS messages (prelogin, login, SQL batch, RPC, attention) and
''' answers with token streams in TDS 7.4 form.
''' </summary>
Public Class TdsSession
    ''' <summary>
    ''' The packet size stays 4096 whatever size the client asks for in LOGIN7; SQL Server honours
    ''' the requested size and confirms it with a packet-size ENVCHANGE, which this stub never
    ''' sends.
    ''' </summary>
    Const PacketSize As Integer = 4096
    Const DoneMore As Integer = &H1, DoneError As Integer = &H2, DoneCount As Integer = &H10, DoneAttn As Integer = &H20

    Dim Client As TcpClient
    Dim Net As NetworkStream
    Dim Runner As SqliteRunner
    Dim Output As New MemoryStream
    Shared ReadOnly Collation() As Byte = {&H9, &H4, &HD0, &H0, &H34}
    Shared ReadOnly Epoch As New Date(1900, 1, 1)

    Public Sub New(ByVal xClient As TcpClient)
        Client = xClient
    End Sub

    Public Sub Run()
        Try
            Net = Client.GetStream()
            Do
                Dim MsgType, Status As Byte
                Dim Msg() As Byte = ReadMessage(MsgType, Status)
                If Msg Is Nothing Then Exit Do
                Select Case MsgType
                    Case &H12
                        ' The client's PRELOGIN options are not read and encryption is always
                        ' answered as not supported, whereas SQL Server can negotiate TLS.
                        SendPreLogin()
                    Case &H10
                        If Not Login(Msg) Then Exit Do
                    Case &H1, &H3
                        If (Status And &H8) <> 0 Then ResetConnection()
                        If MsgType = &H1 Then
                            Dim Skip As Integer = BitConverter.ToInt32(Msg, 0)
                            ' Batch text goes to SqliteRunner, so SQLite runs it rather than a
                            ' T-SQL engine.
                            WriteResults(Runner.Execute(Encoding.Unicode.GetString(Msg, Skip, Msg.Length - Skip), Nothing), False)
                        Else
                            Rpc(Msg)
                        End If
                    Case &H6
                        WriteDone(&HFD, DoneAttn, 0, 0)
                    Case Else
                        ' Other message types, among them the transaction manager requests and
                        ' bulk loads that SQL Server serves, get error 50000 here.
                        WriteError(50000, 16, "TDS message type " & MsgType & " is not supported.")
                        WriteDone(&HFD, DoneError, 0, 0)
                End Select
                Flush()
            Loop
        Catch ex As IOException
        Catch ex As SocketException
        Catch ex As ObjectDisposedException
        Finally
            Client.Close()
            If Runner IsNot Nothing Then Runner.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Reads packets until the one marked end of message; Nothing when the client has gone.
    ''' </summary>
    Function ReadMessage(ByRef MsgType As Byte, ByRef Status As Byte) As Byte()
        Dim Body As New MemoryStream
        Dim First As Boolean = True
        Do
            Dim Head() As Byte = ReadExact(8)
            If Head Is Nothing Then Return Nothing
            If First Then MsgType = Head(0) : Status = Head(1) : First = False
            Dim Length As Integer = Head(2) * 256 + Head(3)
            Dim Data() As Byte = ReadExact(Length - 8)
            If Data Is Nothing Then Return Nothing
            Body.Write(Data, 0, Data.Length)
            If (Head(1) And 1) <> 0 Then Return Body.ToArray()
        Loop
    End Function

    Function ReadExact(ByVal Count As Integer) As Byte()
        Dim Buffer(Count - 1) As Byte
        Dim Done As Integer = 0
        While Done < Count
            Dim n As Integer = Net.Read(Buffer, Done, Count - Done)
            If n <= 0 Then Return Nothing
            Done += n
        End While
        Return Buffer
    End Function

    Sub Flush()
        If Output.Length = 0 Then Return
        Dim Data() As Byte = Output.ToArray()
        Output = New MemoryStream
        Dim Offset As Integer = 0
        Dim PacketId As Byte = 1
        Do
            Dim Size As Integer = Math.Min(PacketSize - 8, Data.Length - Offset)
            Dim Last As Boolean = Offset + Size >= Data.Length
            Dim Packet(Size + 7) As Byte
            Packet(0) = &H4
            Packet(1) = If(Last, CByte(1), CByte(0))
            Packet(2) = CByte((Size + 8) >> 8)
            Packet(3) = CByte((Size + 8) And &HFF)
            Packet(6) = PacketId
            Array.Copy(Data, Offset, Packet, 8, Size)
            Net.Write(Packet, 0, Packet.Length)
            Offset += Size
            PacketId = CByte((PacketId + 1) And &HFF)
            If Last Then Exit Do
        Loop
    End Sub

#Region "Login"
    ''' <summary>
    ''' Answers without encryption: VERSION 11.0.2100, ENCRYPTION not supported, INSTOPT, THREADID,
    ''' MARS off.
    ''' </summary>
    Sub SendPreLogin()
        Dim Options()() As Byte = {New Byte() {&HB, 0, &H8, &H34, 0, 0}, New Byte() {2}, New Byte() {0}, New Byte() {}, New Byte() {0}}
        Dim Offset As Integer = Options.Length * 5 + 1
        For i As Integer = 0 To Options.Length - 1
            Output.WriteByte(CByte(i))
            Output.WriteByte(CByte(Offset >> 8)) : Output.WriteByte(CByte(Offset And &HFF))
            Output.WriteByte(0) : Output.WriteByte(CByte(Options(i).Length))
            Offset += Options(i).Length
        Next
        Output.WriteByte(&HFF)
        For Each Opt As Byte() In Options
            Output.Write(Opt, 0, Opt.Length)
        Next
    End Sub

    Shared Function LoginString(ByVal Msg() As Byte, ByVal At As Integer) As String
        Dim Offset As Integer = BitConverter.ToUInt16(Msg, At)
        Dim Chars As Integer = BitConverter.ToUInt16(Msg, At + 2)
        Return Encoding.Unicode.GetString(Msg, Offset, Chars * 2)
    End Function

    ''' <summary>
    ''' Checks the user and password of a LOGIN7 message and opens the database that it names.
    ''' </summary>
    Function Login(ByVal Msg() As Byte) As Boolean
        ' Only the one LoginUser and LoginPassword pair is accepted, with no other logins and no
        ' integrated authentication, unlike SQL Server.
        Dim User As String = LoginString(Msg, 40)
        Dim Pwd() As Byte = Encoding.Unicode.GetBytes(LoginString(Msg, 44))
        For i As Integer = 0 To Pwd.Length - 1
            Dim b As Integer = Pwd(i) Xor &HA5
            Pwd(i) = CByte(((b << 4) And &HF0) Or (b >> 4))
        Next
        Dim DbName As String = LoginString(Msg, 68)
        If DbName = "" Then DbName = "master"
        If User <> LoginUser OrElse Encoding.Unicode.GetString(Pwd) <> LoginPassword Then
            WriteError(18456, 14, "Login failed for user '" & User & "'.")
            WriteDone(&HFD, DoneError, 0, 0)
            Flush()
            Return False
        End If
        Try
            ' Database names are limited to word characters and hyphens, and each one opens a
            ' SQLite file of that name in DataFolder, which SQL Server does not require.
            If Not Regex.IsMatch(DbName, "^[\w\-]+$") Then Throw New ArgumentException(DbName)
            Runner = New SqliteRunner(Path.Combine(DataFolder, DbName & ".db"))
        Catch ex As Exception
            WriteError(4060, 11, "Cannot open database """ & DbName & """ requested by the login. " & ex.Message)
            WriteDone(&HFD, DoneError, 0, 0)
            Flush()
            Return False
        End Try
        Dim Name() As Byte = Encoding.Unicode.GetBytes(DbName)
        Output.WriteByte(&HE3) : WriteUShort(3 + Name.Length) : Output.WriteByte(1)
        Output.WriteByte(CByte(DbName.Length)) : Output.Write(Name, 0, Name.Length) : Output.WriteByte(0)
        Output.WriteByte(&HE3) : WriteUShort(8) : Output.WriteByte(7)
        Output.WriteByte(5) : Output.Write(Collation, 0, 5) : Output.WriteByte(0)
        ' LOGINACK carries a fixed TDS version whatever version the client offered, while SQL
        ' Server agrees a version with the client.
        Dim Prog() As Byte = Encoding.Unicode.GetBytes("Microsoft SQL Server")
        Output.WriteByte(&HAD) : WriteUShort(1 + 4 + 1 + Prog.Length + 4)
        Output.WriteByte(1)
        Output.Write(New Byte() {&H74, 0, 0, &H4}, 0, 4)
        Output.WriteByte(CByte(Prog.Length \ 2)) : Output.Write(Prog, 0, Prog.Length)
        Output.Write(New Byte() {11, 0, &H8, &H34}, 0, 4)
        WriteDone(&HFD, 0, 0, 0)
        Flush()
        Return True
    End Function

    ''' <summary>
    ''' A pooled connection's reset: the session's SET options go back to their defaults.
    ''' </summary>
    Sub ResetConnection()
        Runner.ResetOptions()
        Output.WriteByte(&HE3) : WriteUShort(3) : Output.WriteByte(18) : Output.WriteByte(0) : Output.WriteByte(0)
    End Sub
#End Region

#Region "RPC"
    ''' <summary>
    ''' sp_executesql: its first parameter is the statement, its second the declarations, the rest
    ''' the values that the statement names.
    ''' </summary>
    Sub Rpc(ByVal Msg() As Byte)
        Dim Pos As Integer = BitConverter.ToInt32(Msg, 0)
        Dim NameLen As Integer = BitConverter.ToUInt16(Msg, Pos) : Pos += 2
        Dim ProcName As String
        If NameLen = &HFFFF Then
            ProcName = If(BitConverter.ToUInt16(Msg, Pos) = 10, "sp_executesql", "#" & BitConverter.ToUInt16(Msg, Pos))
            Pos += 2
        Else
            ProcName = Encoding.Unicode.GetString(Msg, Pos, NameLen * 2)
            Pos += NameLen * 2
        End If
        Pos += 2
        Dim Values As New List(Of Object)
        Dim Names As New List(Of String)
        Try
            While Pos < Msg.Length
                Dim Len As Integer = Msg(Pos)
                Names.Add(Encoding.Unicode.GetString(Msg, Pos + 1, Len * 2))
                Pos += 1 + Len * 2 + 1
                Values.Add(ReadValue(Msg, Pos))
            End While
        Catch ex As Exception
            WriteError(8016, 16, "The incoming RPC request could not be read: " & ex.Message)
            WriteDone(&HFD, DoneError, 0, 0)
            Return
        End Try
        ' Only sp_executesql is run here; any other procedure, named or given by ID, gets error
        ' 2812, though SQL Server would run it.
        If Not ProcName.EndsWith("sp_executesql", StringComparison.OrdinalIgnoreCase) OrElse Values.Count = 0 Then
            WriteError(2812, 16, "Could not find stored procedure '" & ProcName & "'.")
            WriteDone(&HFD, DoneError, 0, 0)
            Return
        End If
        Dim Params As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        For i As Integer = 2 To Values.Count - 1
            Params(Names(i)) = Values(i)
        Next
        Dim Results As List(Of StatementResult) = Runner.Execute(CStr(Values(0)), Params)
        WriteResults(Results, True)
        Output.WriteByte(&H79) : WriteInt(0)
        Dim Failed As Boolean = Results.Exists(Function(r) r.ErrorText IsNot Nothing)
        WriteDone(&HFE, If(Failed, DoneError, 0), 0, 0)
    End Sub

    ''' <summary>
    ''' Reads one parameter's TYPE_INFO and value into a value that SQLite binds.
    ''' </summary>
    Shared Function ReadValue(ByVal M() As Byte, ByRef P As Integer) As Object
        Dim TypeId As Byte = M(P) : P += 1
        Select Case TypeId
            Case &H26, &H68, &H6D, &H6F ' INTN, BITN, FLTN, DATETIMN
                P += 1
                Dim Len As Integer = M(P) : P += 1
                Dim At As Integer = P
                P += Len
                If Len = 0 Then Return DBNull.Value
                Select Case TypeId
                    Case &H26
                        Select Case Len
                            Case 1 : Return CLng(M(At))
                            Case 2 : Return CLng(BitConverter.ToInt16(M, At))
                            Case 4 : Return CLng(BitConverter.ToInt32(M, At))
                            Case Else : Return BitConverter.ToInt64(M, At)
                        End Select
                    Case &H68
                        Return CLng(If(M(At) <> 0, 1, 0))
                    Case &H6D
                        Return If(Len = 4, CDbl(BitConverter.ToSingle(M, At)), BitConverter.ToDouble(M, At))
                    Case Else
                        Dim d As Date
                        If Len = 4 Then
                            d = Epoch.AddDays(BitConverter.ToUInt16(M, At)).AddMinutes(BitConverter.ToUInt16(M, At + 2))
                        Else
                            d = Epoch.AddDays(BitConverter.ToInt32(M, At)).AddMilliseconds(Math.Round(BitConverter.ToUInt32(M, At + 4) / 0.3))
                        End If
                        Return SqliteRunner.DateText(d)
                End Select
            Case &H6A, &H6C ' DECIMALN, NUMERICN
                Dim Scale As Integer = M(P + 2)
                P += 3
                Dim Len As Integer = M(P) : P += 1
                If Len = 0 Then Return DBNull.Value
                Dim Magnitude(Len - 1) As Byte
                Array.Copy(M, P + 1, Magnitude, 0, Len - 1)
                Dim Value As BigInteger = New BigInteger(Magnitude)
                If M(P) = 0 Then Value = -Value
                P += Len
                If Scale = 0 Then Return CLng(Value)
                ' A decimal with a scale becomes a Double, so it is not kept exact as SQL Server
                ' keeps a decimal.
                Return CDbl(Value) / Math.Pow(10, Scale)
            Case &HE7, &HEF, &HA7, &HAF ' NVARCHAR, NCHAR, VARCHAR, CHAR
                Dim MaxLen As Integer = BitConverter.ToUInt16(M, P)
                P += 2 + 5
                Dim Data() As Byte
                If MaxLen = &HFFFF Then
                    Data = ReadPlp(M, P)
                Else
                    Dim Len As Integer = BitConverter.ToUInt16(M, P) : P += 2
                    If Len = &HFFFF Then Return DBNull.Value
                    Data = New Byte(Len - 1) {}
                    Array.Copy(M, P, Data, 0, Len) : P += Len
                End If
                If Data Is Nothing Then Return DBNull.Value
                Return If(TypeId = &HE7 OrElse TypeId = &HEF, Encoding.Unicode.GetString(Data), Encoding.GetEncoding(1252).GetString(Data))
            Case &H63, &H23 ' NTEXT, TEXT
                P += 4 + 5
                Dim Len As Integer = BitConverter.ToInt32(M, P) : P += 4
                If Len < 0 Then Return DBNull.Value
                Dim Text As String = If(TypeId = &H63, Encoding.Unicode.GetString(M, P, Len), Encoding.GetEncoding(1252).GetString(M, P, Len))
                P += Len
                Return Text
            Case Else
                ' Any parameter type not listed above, such as uniqueidentifier, varbinary or
                ' datetime2, is refused here, though SQL Server accepts these.
                Throw New NotSupportedException("parameter type 0x" & Hex(TypeId))
        End Select
    End Function

    Shared Function ReadPlp(ByVal M() As Byte, ByRef P As Integer) As Byte()
        Dim Total As ULong = BitConverter.ToUInt64(M, P) : P += 8
        If Total = ULong.MaxValue Then Return Nothing
        Dim Data As New MemoryStream
        Do
            Dim Chunk As Integer = BitConverter.ToInt32(M, P) : P += 4
            If Chunk = 0 Then Exit Do
            Data.Write(M, P, Chunk) : P += Chunk
        Loop
        Return Data.ToArray()
    End Function
#End Region

#Region "Results"
    ''' <summary>
    ''' Each statement's columns, rows, errors and DONE; inside an RPC the DONE is DONEINPROC.
    ''' </summary>
    Sub WriteResults(ByVal Results As List(Of StatementResult), ByVal InProc As Boolean)
        For i As Integer = 0 To Results.Count - 1
            Dim r As StatementResult = Results(i)
            Dim Status As Integer = If(InProc OrElse i < Results.Count - 1, DoneMore, 0)
            If r.ErrorText IsNot Nothing Then
                WriteError(r.ErrorNumber, 16, r.ErrorText)
                Status = Status Or DoneError
            ElseIf r.Columns IsNot Nothing Then
                WriteColumns(r)
                For Each Row As Object() In r.Rows
                    Output.WriteByte(&HD1)
                    For c As Integer = 0 To r.Columns.Count - 1
                        WriteValue(r.Columns(c), Row(c))
                    Next
                Next
            End If
            If r.HasCount Then Status = Status Or DoneCount
            WriteDone(If(InProc, &HFF, &HFD), Status, r.CurCmd, r.Count)
        Next
        If Results.Count = 0 AndAlso Not InProc Then WriteDone(&HFD, 0, 0, 0)
    End Sub

    Sub WriteColumns(ByVal r As StatementResult)
        Output.WriteByte(&H81) : WriteUShort(r.Columns.Count)
        For Each c As ResultColumn In r.Columns
            WriteInt(0)
            ' 0x08: updatable unknown, which SqlClient reads as not read-only.
            Dim Flags As Integer = If(c.Nullable, 1, 0) Or &H8 Or If(c.IsIdentity, &H10, 0)
            WriteUShort(Flags)
            Select Case c.Kind
                Case "int", "bigint"
                    Output.WriteByte(&H26) : Output.WriteByte(If(c.Kind = "int", CByte(4), CByte(8)))
                Case "bit"
                    Output.WriteByte(&H68) : Output.WriteByte(1)
                Case "float"
                    Output.WriteByte(&H6D) : Output.WriteByte(8)
                Case "numeric"
                    Output.WriteByte(&H6C) : Output.WriteByte(17) : Output.WriteByte(c.Precision) : Output.WriteByte(c.Scale)
                Case "datetime"
                    Output.WriteByte(&H6F) : Output.WriteByte(8)
                Case Else
                    ' Every column kind not listed above goes out as nvarchar(max) text rather
                    ' than in its own SQL Server type.
                    Output.WriteByte(&HE7) : WriteUShort(&HFFFF) : Output.Write(Collation, 0, 5)
            End Select
            WriteBText(c.Name)
        Next
        If r.TableName Is Nothing Then Return
        Dim Table() As Byte = Encoding.Unicode.GetBytes(r.TableName)
        Output.WriteByte(&HA4) : WriteUShort(3 + Table.Length)
        Output.WriteByte(1) : WriteUShort(r.TableName.Length) : Output.Write(Table, 0, Table.Length)
        Output.WriteByte(&HA5) : WriteUShort(3 * r.Columns.Count)
        For i As Integer = 0 To r.Columns.Count - 1
            Output.WriteByte(CByte(i + 1))
            Output.WriteByte(If(r.Columns(i).BaseTable, CByte(1), CByte(0)))
            Output.WriteByte(If(r.Columns(i).IsKey, CByte(&H8), If(r.Columns(i).BaseTable, CByte(0), CByte(&H4))))
        Next
    End Sub

    ''' <summary>
    ''' A value that does not convert to its column's type goes as NULL.
    ''' </summary>
    Sub WriteValue(ByVal c As ResultColumn, ByVal Value As Object)
        Dim Data() As Byte = Nothing
        Try
            If Value IsNot Nothing AndAlso Not IsDBNull(Value) Then
                Select Case c.Kind
                    Case "int" : Data = BitConverter.GetBytes(Convert.ToInt32(Value))
                    Case "bigint" : Data = BitConverter.GetBytes(Convert.ToInt64(Value))
                    Case "bit" : Data = New Byte() {If(Convert.ToBoolean(Value), CByte(1), CByte(0))}
                    Case "float" : Data = BitConverter.GetBytes(Convert.ToDouble(Value))
                    Case "numeric"
                        Dim Scaled As BigInteger = New BigInteger(Math.Round(Convert.ToDecimal(Value), c.Scale) * CDec(Math.Pow(10, c.Scale)))
                        Data = New Byte(16) {}
                        Data(0) = If(Scaled.Sign < 0, CByte(0), CByte(1))
                        Dim Magnitude() As Byte = BigInteger.Abs(Scaled).ToByteArray()
                        Array.Copy(Magnitude, 0, Data, 1, Math.Min(16, Magnitude.Length))
                    Case "datetime"
                        Dim d As Date = If(TypeOf Value Is Date, CDate(Value), Date.Parse(CStr(Value), Globalization.CultureInfo.InvariantCulture))
                        Data = New Byte(7) {}
                        BitConverter.GetBytes((d.Date - Epoch).Days).CopyTo(Data, 0)
                        BitConverter.GetBytes(CUInt(Math.Round(d.TimeOfDay.TotalMilliseconds * 0.3))).CopyTo(Data, 4)
                    Case Else
                        Data = Encoding.Unicode.GetBytes(SqliteRunner.ValueText(Value))
                End Select
            End If
        Catch ex As Exception
            Data = Nothing
        End Try
        Select Case c.Kind
            Case "int", "bigint", "bit", "float", "numeric", "datetime"
                If Data Is Nothing Then
                    Output.WriteByte(0)
                Else
                    Output.WriteByte(CByte(Data.Length)) : Output.Write(Data, 0, Data.Length)
                End If
            Case Else
                If Data Is Nothing Then
                    WriteLong(-1)
                Else
                    WriteLong(Data.Length)
                    If Data.Length > 0 Then WriteInt(Data.Length) : Output.Write(Data, 0, Data.Length)
                    WriteInt(0)
                End If
        End Select
    End Sub

    Sub WriteError(ByVal Number As Integer, ByVal Severity As Byte, ByVal Message As String)
        Dim Msg() As Byte = Encoding.Unicode.GetBytes(Message)
        Output.WriteByte(&HAA) : WriteUShort(4 + 1 + 1 + 2 + Msg.Length + 1 + 1 + 4)
        WriteInt(Number) : Output.WriteByte(1) : Output.WriteByte(Severity)
        WriteUShort(Message.Length) : Output.Write(Msg, 0, Msg.Length)
        ' The server and procedure names are sent empty and the line number as 1, whereas SQL
        ' Server fills in its server name and the line of the failing statement.
        Output.WriteByte(0) : Output.WriteByte(0) : WriteInt(1)
    End Sub

    Sub WriteDone(ByVal Token As Byte, ByVal Status As Integer, ByVal CurCmd As Integer, ByVal Count As Long)
        Output.WriteByte(Token) : WriteUShort(Status) : WriteUShort(CurCmd) : WriteLong(Count)
    End Sub

    Sub WriteBText(ByVal Text As String)
        Dim Data() As Byte = Encoding.Unicode.GetBytes(Text)
        Output.WriteByte(CByte(Text.Length)) : Output.Write(Data, 0, Data.Length)
    End Sub

    Sub WriteUShort(ByVal Value As Integer)
        Output.WriteByte(CByte(Value And &HFF)) : Output.WriteByte(CByte((Value >> 8) And &HFF))
    End Sub

    Sub WriteInt(ByVal Value As Integer)
        Output.Write(BitConverter.GetBytes(Value), 0, 4)
    End Sub

    Sub WriteLong(ByVal Value As Long)
        Output.Write(BitConverter.GetBytes(Value), 0, 8)
    End Sub
#End Region
End Class
