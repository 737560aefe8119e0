' Reads the database connection settings from a registry key under HKEY_LOCAL_MACHINE into the
' shared fields of ModulClass. It builds two SQL Server connection strings from them and opens one
' as a probe. Callers need to run LoadRegisty before using xConRegisty or xConMicrosoftDataBase.
' It returns True when any step fails and False when the probe succeeds.
Imports Microsoft.Win32
Imports System.Data.SqlClient
Imports System.IO
Module ModulBut

#Region "Function รองรับ SQL2008,2012,2014"

    Function LoadRegisty() As Boolean
        LoadRegisty = False

        Try
            Dim xReg As RegistryKey
            xReg = Registry.LocalMachine.OpenSubKey("Software\Tiger\ZK")
            Dim r1, r2, r3, r4 As String
            Dim ip As String
            r1 = xReg.GetValue("ServerName") 'server
            r2 = xReg.GetValue("DatabaseName") & "" 'database
            r3 = xReg.GetValue("UserID") 'uid
            r4 = xReg.GetValue("Password") & "" 'pwd, "" when there is none
            ' A leading # marks a password that frmConfig encrypted. The marker is removed before
            ' decrypting, and any other value is used as typed.
            If r4.StartsWith("#") = True Then
                If r4.Length > 0 Then
                    Dim m As New MyCrypt
                    r4 = r4.Substring(1)
                    r4 = m.Decrypt(r4, "CRYPT_KEY_PLACEHOLDER")
                End If
            End If
            Try
                ' adoConn falls back to 2 when reading or converting TypeDatabase throws.
                adoConn = Val(xReg.GetValue("TypeDatabase"))
            Catch ex As Exception
                adoConn = 2
            End Try
            '---------------------IP
            Try
                ip = xReg.GetValue("IPAddress")
            Catch ex As Exception
                ip = ""
            End Try


            '---------------------------------------------------------------------------------------------------ระบบ Login
            TSVName = r1 : TDBName = r2 : TUID = r3 : TPW = r4 : TIP = ip
            Auten = xReg.GetValue("Auten") & ""
            xReg.Close()
            ' An Auten value of 0 selects Windows integrated security. Any other value, including
            ' a missing one read as empty, uses the stored user and password.
            If Auten = "0" Then
                xConMicrosoftDataBase = "Data Source=" & TSVName & ";Initial Catalog=" & "MicrosoftDataBase" & ";Integrated Security=True"
                xConRegisty = "Data Source=" & TSVName & ";Initial Catalog=" & r2 & ";Integrated Security=True"
            Else
                xConMicrosoftDataBase = "server=" & TSVName & ";database=" & "MicrosoftDataBase" & ";uid=" & TUID & ";pwd=" & TPW + ";application name=DalsaLor_app"
                xConRegisty = "server=" & TSVName & ";database=" & TDBName & ";uid=" & TUID & ";pwd=" & TPW + ";application name=DalsaLor_app"
            End If
            '----------------------------------------------------------------------------------------------------------------------
            Dim xConnect As New SqlConnection(xConRegisty)
            ' Opening and closing at once only tests that xConRegisty works. If the key is missing
            ' or the server refuses the login, control goes to the catch below.
            xConnect.Open()
            xConnect.Close()
        Catch ex As Exception
            MessageBox.Show("ตรวจสอบการติดต่อฐานข้อมูลก่อน", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            LoadRegisty = True
        End Try
        ' The error folder is made whether or not the connection test passed.
        If Not Directory.Exists(Application.StartupPath & "\ErrorFile") Then
            Try
                MkDir(Application.StartupPath & "\ErrorFile")
            Catch myStackError As Exception
                MsgBox(myStackError.Message)
            End Try
        End If

    End Function
#End Region

End Module
