' Lets the user view, test and save the SQL Server connection settings that LoadRegisty reads.
' Loading fills the text boxes from the registry key and decrypts a #-marked password. Button3
' tries the typed values and rejects servers older than version 10. Button1 writes the values back
' with the password encrypted and restarts the program, while Button2 only closes the form.
Imports Microsoft.Win32
Imports System.Data.SqlClient
Public Class frmConfig

#Region "Function"

#End Region

#Region "Load"
    ''' <summary>
    ''' Any failure here, such as a missing key, is swallowed and leaves the fields blank, so
    ''' first-time setup still opens. A missing Password value shows as an empty password.
    ''' </summary>
    Private Sub frmConfig_Load(sender As System.Object, e As System.EventArgs) Handles MyBase.Load
        Try

            Dim xReg As RegistryKey
            xReg = Registry.LocalMachine.OpenSubKey("Software\Tiger\ZK")
            Dim rd4, rdt As String
            Dim ip As String
            Try
                rdt = xReg.GetValue("TypeDatabase")
            Catch ex As Exception
                rdt = "2"
            End Try
            Try
                ip = xReg.GetValue("IPAddress")
            Catch ex As Exception
                ip = ""
            End Try

            rd4 = xReg.GetValue("Password") & ""
            ' Same marker rule as LoadRegisty: a leading # means the rest is encrypted.
            If rd4.StartsWith("#") = True Then
                If rd4.Length > 0 Then
                    Dim m As New MyCrypt
                    rd4 = rd4.Substring(1)
                    rd4 = m.Decrypt(rd4, "CRYPT_KEY_PLACEHOLDER")
                End If
            End If

            zkServer.Text = xReg.GetValue("ServerName")
            zkDatabase.Text = xReg.GetValue("DatabaseName")
            zkUser.Text = xReg.GetValue("UserID")
            zkPWD.Text = rd4


        Catch ex As Exception

        End Try
    End Sub
#End Region


#Region "Funtion DataBase"


    Private Sub Button1_Click_1(sender As System.Object, e As System.EventArgs) Handles Button1.Click
        adoConn = 1

        Dim xReg As RegistryKey
        Dim Servers, MSDB, Users, Pwd As String
        ' CreateSubKey opens the key for writing and creates it on first setup. Writing under
        ' HKEY_LOCAL_MACHINE needs administrator rights.
        xReg = Registry.LocalMachine.CreateSubKey("Software\Tiger\ZK")
        Servers = Trim(zkServer.Text)
        MSDB = Trim(zkDatabase.Text)
        Users = Trim(zkUser.Text)
        Pwd = Trim(zkPWD.Text)
        ' An empty password is stored as empty with no marker, so readers take it as plain text.
        If Pwd.Length > 0 Then
            Dim m As New MyCrypt
            Pwd = m.Encrypt(Pwd)
            Pwd = "#" + Pwd
        End If
        ' TypeDatabase is always saved as 1, matching adoConn above. Auten is not written here.
        xReg.SetValue("TypeDatabase", "1")
        xReg.SetValue("ServerName", Servers)
        xReg.SetValue("DatabaseName", MSDB)
        xReg.SetValue("UserID", Users)
        xReg.SetValue("Password", Pwd)
        MessageBox.Show("บันทึกเสร็จเรียบร้อย เข้าโปรแกรมใหม่", "การติดตั้งค่า", MessageBoxButtons.OK, MessageBoxIcon.Information)
        ' Restart launches a new instance of the program, and End then stops this instance at
        ' once.
        Application.Restart()
        End
    End Sub
    Private Sub Button2_Click(sender As System.Object, e As System.EventArgs) Handles Button2.Click
        Me.Close()
    End Sub
    Private Sub Button3_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button3.Click

        Try
            ' The test always uses SQL login with the typed values, whatever Auten holds, and
            ' saves nothing.
            Dim SqlConnect As String = "server=" & zkServer.Text & ";database=" & zkDatabase.Text & ";uid=" & zkUser.Text & ";pwd=" & zkPWD.Text
            Dim dbConnect As New SqlConnection(SqlConnect)
            dbConnect.Open()
            Dim SqlCmd As SqlCommand
            SqlCmd = dbConnect.CreateCommand()
            SqlCmd.CommandText = "SELECT SERVERPROPERTY('ProductVersion') AS 'ProductVersion'"
            ' Appending an empty string turns a null result into an empty string, which Val reads
            ' as 0.
            Dim ver As String = SqlCmd.ExecuteScalar() & ""
            dbConnect.Close()
            ' Val reads the leading number of ProductVersion. For example, 10.50.1600.1 gives 10.5
            ' and passes, while 9.00.5000.00 gives 9 and is refused.
            If Val(ver) < 10 Then
                MessageBox.Show("ไม่สามารถใช้กับ SQL Server ที่ต่ำกว่า SQL 2008 ได้", "Alert", MessageBoxButtons.OK, MessageBoxIcon.None)
                Exit Sub
            End If
            MessageBox.Show("Connection (ZK) Success", "Success", MessageBoxButtons.OK, MessageBoxIcon.None)
        Catch ex As Exception
            MessageBox.Show("Connect (ZK) Fail", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub
#End Region

    Private Sub rd2_CheckedChanged(sender As System.Object, e As System.EventArgs)
        adoConn = 2
    End Sub

    Private Sub rd1_CheckedChanged(sender As System.Object, e As System.EventArgs)
        adoConn = 1
    End Sub
End Class
