Imports System.Data.SqlClient
''' <summary>
''' Fills DataSet tables from SQL Server. The callers hand in the database type code and a second
''' connection string as well; every database here is SQL Server on the first string.
''' </summary>
Public Class Mydata
    Dim ConStr As String

    Public Sub New(ByVal xadoConn As Byte, ByVal xConStr As String, ByVal xConStr2 As String)
        ConStr = xConStr
    End Sub

    ''' <summary>
    ''' Fills the table named TableName with what Sql returns. On an error ShowError shows it in a
    ''' message box; otherwise the error goes to the caller.
    ''' </summary>
    Public Sub GetDataset(ByVal ds As DataSet, ByVal Sql As String, ByVal TableName As String, ByVal ShowError As Boolean)
        Try
            Using da As New SqlDataAdapter(Sql, ConStr)
                da.Fill(ds, TableName)
            End Using
        Catch ex As Exception
            If Not ShowError Then Throw
            MessageBox.Show(ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub
End Class
