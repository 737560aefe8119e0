' Sends a LINE Notify message when a person's scan arrives, looking up that person's token in the
' TGA_LineNotifyID table. LoadRegistyLine builds ConnStr and must run first.
' GET_TypeDatabaseNotify then sets TigerDataBase, which picks the token column for each query:
' UIDFinger for "F", UID for "R" and "C". LoadMemLine fills the shared Mem_LineUID cache once.
' MapPerson_LineUID consults that cache for each scan, queries the table on a miss and passes the
' token to SendMessages. The cache is Shared, so all instances see the same entries.
Imports Microsoft.Win32
Imports System.Data.SqlClient
Imports Microsoft.VisualBasic.Strings

Public Class C_LineAPINotify
    Public LineToken As String
    Public TigerDataBase As String = ""
    Public CKSendMessages As Boolean
    Public strError As String
    Public Line_Get_content As String
    Public CIEn As New Globalization.CultureInfo("en-US")
    Public CITH As New Globalization.CultureInfo("th-TH")
    Public DatabaseName As String = ""
    Public ConnStr As String = "'"
    ''' <summary>
    ''' Where SendMessages posts; the NotifyURL value of Software\Tiger\LineNotify replaces it.
    ''' </summary>
    Public NotifyURL As String = "https://notify-api.line.me/api/notify"
    ''' <summary>
    ''' Keyed by person code as text and emptied by MEM_deleteDatabase. It stays Nothing until
    ''' LoadMemLine runs, and until then MapPerson_LineUID fails inside its own Try and sends
    ''' nothing.
    ''' </summary>
    Private Shared Mem_LineUID As Dictionary(Of String, Line_Person)

    Public Sub UpdateVB6_ID_Card()
        Try
            ' Rewrites codes with leading zeros as plain numbers, so '00123' becomes '123' and
            ' then matches a code sent without padding. Any failure, such as a non-numeric code
            ' that the cast rejects, is swallowed, and the single statement leaves every row
            ' unchanged.
            sqlStr = "update TGA_LineNotifyID set VB6_ID_Card=CAST(VB6_ID_Card  as decimal(18,0)) from TGA_LineNotifyID Where VB6_ID_Card like '0%'"
            Dim PPconn As New SqlConnection(ConnStr)
            PPconn.Open()
            Dim PPsqlcmd As New SqlCommand(sqlStr, PPconn)
            Try
                PPsqlcmd.ExecuteNonQuery()
            Catch ex As Exception
            End Try
            PPconn.Close()
        Catch ex As Exception
        End Try
    End Sub
    Public Sub LoadMemLine(xMemDB As C_DataBase)

        ' Loads only on the first call. After MEM_deleteDatabase empties the dictionary it is no
        ' longer Nothing, so later calls load nothing and lookups fall back to per-code queries in
        ' MapPerson_LineUID.
        If Mem_LineUID Is Nothing Then
            Mem_LineUID = New Dictionary(Of String, Line_Person)
            '**********Load DataSet**********
            Dim PPCDst As New DataSet
            Dim PPxDdata As New Mydata(adoConn, ConnStr, ConnStr)
            Try
                PPCDst.Tables("UID").Clear()
            Catch ex As Exception
            End Try
            If TigerDataBase = "F" Then sqlStr = "SELECT VB6_ID_Card as PersonCode ,UIDFinger as UID  , CK_SendFinger  FROM TGA_LineNotifyID "
            If TigerDataBase = "R" Then sqlStr = "SELECT VB6_ID_Card as PersonCode , UID  , CK_SendFinger  FROM TGA_LineNotifyID "
            If TigerDataBase = "C" Then sqlStr = "SELECT VB6_ID_Card as PersonCode , UID  , CK_SendFinger  FROM TGA_LineNotifyID "
            PPxDdata.GetDataset(PPCDst, sqlStr, "UID", False)
            '**********Load DataSet**********

            For Each Mrow As DataRow In PPCDst.Tables("UID").Rows
                If Trim(Mrow("PersonCode") & "") <> "" And Trim(Mrow("UID") & "") <> "" Then
                    Try
                        ' For a code with several rows, the last row's UID and flag are stored
                        ' when the code is first met. Later rows with that code hit a duplicate
                        ' key in Add, which throws and is ignored. For example, rows 123→a then
                        ' 123→b leave 123 mapped to b.
                        Dim A = PPCDst.Tables("UID").Select("PersonCode='" & Trim(Mrow("PersonCode") & "") & "'")
                        If A.Count > 1 Then
                            Mem_LineUID.Add(A(A.Count - 1)("PersonCode") & "", New Line_Person With {.UID = A(A.Count - 1)("UID") & "", .LastTime = Date.Now, .CKSendTime = A(A.Count - 1)("CK_SendFinger")})
                        Else
                            Mem_LineUID.Add(Mrow("PersonCode") & "", New Line_Person With {.UID = Mrow("UID") & "", .LastTime = Date.Now, .CKSendTime = Mrow("CK_SendFinger")})
                        End If
                    Catch ex As Exception
                    End Try

                End If
            Next
        End If
    End Sub

    Public Sub MEM_deleteDatabase()
        ' Keys are copied to an array first because removing entries while enumerating the
        ' dictionary itself would throw.
        Dim keysToDelete = Mem_LineUID.Select(Function(el) el.Key).ToArray() 'Array of the keys which has to be deleted
        For Each key As String In keysToDelete
            Mem_LineUID.Remove(key)
        Next
    End Sub

    Public Sub GET_TypeDatabaseNotify(ID_Company As Integer, xMemDB As C_DataBase)

        Try
            '**********Load DataSet**********
            Dim PPCDst As New DataSet
            Dim TKxDdata As New Mydata(adoConn, ConnStr, ConnStr)
            Try
                PPCDst.Tables("Token").Clear()
            Catch ex As Exception
            End Try
            sqlStr = "select * from TGA_ConfigNotify where CompanyID = " & ID_Company
            TKxDdata.GetDataset(PPCDst, sqlStr, "Token", False)
            ' Only the first matching row counts. With no row or an error, TigerDataBase keeps its
            ' previous value.
            If PPCDst.Tables("Token").Rows.Count > 0 Then
                TigerDataBase = PPCDst.Tables("Token").Rows(0)("TigerDataBase") & ""
            End If
            '**********Load DataSet**********
        Catch ex As Exception
        End Try
    End Sub

    Public Sub MapPerson_LineUID(personCode As String, TimeStampR As Date, formatpersonCode As String, xMain As Mainserver, MachName As String)
        Try
            Dim LineUser As Line_Person
            If Mem_LineUID.ContainsKey(personCode) Then
                LineUser = Mem_LineUID.Item(personCode)
                ' A cached person is sent a message only when the scan is newer than LastTime and
                ' the flag is set. LastTime starts at load time and then holds the last scan sent,
                ' so repeated or older scans are dropped.
                If LineUser.LastTime < TimeStampR Then
                    If LineUser.CKSendTime = True Then
                    Else
                        Exit Sub
                    End If
                Else
                    Exit Sub
                End If
            Else
                '**********Load DataSet**********
                Dim PPCDst As New DataSet
                Dim PPxDdata As New Mydata(adoConn, ConnStr, ConnStr)
                Try
                    PPCDst.Tables("UID").Clear()
                Catch ex As Exception
                End Try
                If TigerDataBase = "R" Then sqlStr = "SELECT  VB6_ID_Card as PersonCode , UID   ,CK_SendFinger  FROM TGA_LineNotifyID  Where VB6_ID_Card='" & Replace(personCode, "'", "''") & "'"
                If TigerDataBase = "F" Then sqlStr = "SELECT  VB6_ID_Card as PersonCode ,UIDFinger as UID   ,CK_SendFinger  FROM TGA_LineNotifyID  Where VB6_ID_Card='" & Replace(personCode, "'", "''") & "'"
                ' In mode "C" the code also matches its padded form: with code "123" and format
                ' "00000", Val gives 123 and Format gives "00123".
                If TigerDataBase = "C" Then sqlStr = "SELECT  VB6_ID_Card as PersonCode , UID  ,CK_SendFinger  FROM TGA_LineNotifyID  Where VB6_ID_Card='" & Replace(personCode, "'", "''") & "' or VB6_ID_Card='" & Replace(Format(Val(personCode & ""), formatpersonCode), "'", "''") & "'"
                PPxDdata.GetDataset(PPCDst, sqlStr, "UID", False)
                '**********Load DataSet**********

                If PPCDst.Tables("UID").Rows.Count > 0 Then
                    ' When several rows match, the last one is used, as in LoadMemLine.
                    Dim Mrow = PPCDst.Tables("UID").Rows(PPCDst.Tables("UID").Rows.Count - 1)
                    If PPCDst.Tables("UID").Rows.Count > 1 Then
                        ' The key is the code as the device sent it, which the next scan looks up,
                        ' whatever form the stored code has.
                        Mem_LineUID.Add(personCode, New Line_Person With {.UID = Mrow("UID") & "", .LastTime = Date.Now, .CKSendTime = Mrow("CK_SendFinger")})
                    Else
                        Mrow = PPCDst.Tables("UID").Rows(0)
                        Mem_LineUID.Add(personCode, New Line_Person With {.UID = Mrow("UID") & "", .LastTime = Date.Now, .CKSendTime = Mrow("CK_SendFinger")})

                    End If
                    LineUser = Mem_LineUID.Item(personCode)
                    ' The entry is cached even when sending is off, so later scans of this code
                    ' exit on the cached flag without querying again.
                    If Mrow("CK_SendFinger") = False Then Exit Sub
                Else
                    Exit Sub
                End If
            End If
            ' Line_Person is a class, so this updates the cached entry. On a first lookup LastTime
            ' was Date.Now and is replaced here, so the first scan is sent whatever its time.
            LineUser.LastTime = TimeStampR
            xMain.WriteError_To_Listbox("เริ่มส่งไลน์รหัส : " & personCode & "      UID : " & LineUser.UID)
            Dim Res As String
            Dim Mystr As String = ""
            Dim AllStr As String = ""
            ' th-TH formats with the Thai Buddhist calendar, so the printed year is 543 more than
            ' the Gregorian year, and MMMM gives the Thai month name.
            AllStr = "วันที่ : " & TimeStampR.ToString("dd/MMMM/yyyy HH:mm", CITH) & vbCrLf
            AllStr = AllStr & "ชื่อเครื่อง : " & MachName & ""
            Res = SendMessages(LineUser.UID, AllStr)
            xMain.WriteError_To_Listbox("ผลการส่งแบบรายบุคคล : " & Res)
        Catch ex As Exception

        End Try
    End Sub
    Public Function SendMessages(LineUID As String, StrMessage As String) As String
        CKSendMessages = False
        Try
            ' Sets the allowed protocols for the whole process, not just this request, permitting
            ' TLS 1.0 through 1.2.
            System.Net.ServicePointManager.SecurityProtocol = Net.SecurityProtocolType.Tls Or Net.SecurityProtocolType.Tls11 Or Net.SecurityProtocolType.Tls12
            Using myWebclients As System.Net.WebClient = New System.Net.WebClient()
                myWebclients.Headers.Add("Content-Type", "application/x-www-form-urlencoded")
                ' The person's stored UID is sent as the bearer token, which LINE Notify uses to
                ' choose where the message goes.
                myWebclients.Headers.Add("Authorization", "Bearer " & LineUID)
                ' The text is percent-escaped as UTF-8 so that Thai characters, spaces and '&'
                ' survive the form body; a space, for example, becomes %20.
                Dim Postpara As Byte() = System.Text.Encoding.UTF8.GetBytes("message=" & Uri.EscapeDataString(StrMessage))
                ' WebClient throws on a non-success HTTP status, so such replies reach the Catch
                ' and their message is returned instead of "OK".
                myWebclients.UploadData(New Uri(NotifyURL), "POST", Postpara)
            End Using
            strError = "OK"
        Catch ex As Exception
            strError = ex.Message
        End Try
        Return strError
    End Function

    Public Sub LoadRegistyLine()
        Try
            Dim Key As RegistryKey
            Dim ServerName As String
            Dim DatabaseName As String
            Dim UserID As String
            Dim PWD As String
            ' If the key is missing, OpenSubKey returns Nothing and the next line throws, which
            ' leaves ConnStr empty.
            Key = Registry.LocalMachine.OpenSubKey("Software\Tiger\LineNotify")
            ServerName = Key.GetValue("ServerName")
            DatabaseName = Key.GetValue("DatabaseName") & ""
            UserID = Key.GetValue("UserID")
            PWD = Key.GetValue("Password")
            ConnStr = "server=" & ServerName & ";database=" & DatabaseName & ";uid=" & UserID & ";pwd=" & PWD
            ' NotifyURL keeps its default unless the registry value exists and is not empty.
            If Key.GetValue("NotifyURL") & "" <> "" Then NotifyURL = Key.GetValue("NotifyURL")
        Catch ex As Exception
            ConnStr = ""
        End Try

    End Sub
End Class
