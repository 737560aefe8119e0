Imports System.Data.SqlClient
''' <summary>
''' One SQL Server connection with the command that runs on it. sqlStr holds the statement;
''' cmdConnection makes the command from it, cmdTxt sets it on the command again. A statement runs
''' on an opened connection, and opens it first when Open was not called. Dispose, as Using calls it,
''' closes the connection.
''' </summary>
Public Class connExecute
    Implements IDisposable
    Public sqlStr As String = ""
    Dim Conn As SqlConnection
    Dim Cmd As SqlCommand

    Public Sub New(ByVal ConStr As String)
        Conn = New SqlConnection(ConStr)
    End Sub

    Public Sub Open()
        If Conn.State <> ConnectionState.Open Then Conn.Open()
    End Sub

    Public Sub Close()
        Conn.Close()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Conn.Dispose()
    End Sub

    Public Sub cmdConnection()
        Cmd = New SqlCommand(sqlStr, Conn)
    End Sub

    Public Sub cmdTxt()
        If Cmd Is Nothing Then cmdConnection()
        Cmd.Parameters.Clear()
        Cmd.CommandText = sqlStr
    End Sub

    ''' <summary>
    ''' Type codes: "NV" nvarchar, "D" datetime, "NM" numeric.
    ''' </summary>
    Public Sub sqlParameter_Value(ByVal Name As String, ByVal TypeCode As String, ByVal Value As Object)
        Dim xType As SqlDbType = SqlDbType.NVarChar
        If TypeCode = "D" Then xType = SqlDbType.DateTime
        If TypeCode = "NM" Then xType = SqlDbType.Decimal
        Cmd.Parameters.Add(Name, xType).Value = Value
    End Sub

    ''' <summary>
    ''' Each "?" marker takes the name of the parameter added in its place, the first "?" the first
    ''' parameter.
    ''' </summary>
    Public Function ExecuteNonQuery() As Integer
        Open()
        If Cmd.Parameters.Count > 0 Then
            Dim Parts() As String = Cmd.CommandText.Split("?"c)
            Cmd.CommandText = Parts(0)
            For i As Integer = 1 To Parts.Length - 1
                Cmd.CommandText &= Cmd.Parameters(i - 1).ParameterName & Parts(i)
            Next
        End If
        Return Cmd.ExecuteNonQuery()
    End Function

    Public Function ExecuteReader(ByVal Sql As String, ByVal Parameters() As SqlParameter, ByVal Behavior As CommandBehavior) As IDataReader
        Open()
        Dim ReadCmd As New SqlCommand(Sql, Conn)
        If Parameters IsNot Nothing Then ReadCmd.Parameters.AddRange(Parameters)
        Return ReadCmd.ExecuteReader(Behavior)
    End Function
End Class
