Imports System.Data.SqlTypes
Imports System.Data.SqlClient
''' <summary>
''' Handles one uploaded photo: the body's first line carries a PIN= stamp and the image bytes
''' follow the first zero byte of the raw buffer. The image is saved under MemDB.pathPhoto in
''' SN\year\month-day folders, then one ZFP_ShowPhoto row records it.
''' </summary>
Public Class C_Photo
    ''' <summary>
    ''' Set by the caller before attpholog runs; it becomes a folder level, the SN column value and
    ''' the prefix of every logged error.
    ''' </summary>
    Public SN As String
    ''' <summary>
    ''' Holds the first body line, for example "PIN=20180629103000-1", and is rewritten in place
    ''' once the "PIN=" prefix is stripped.
    ''' </summary>
    Dim ImageName As String

    Dim Main As Mainserver
    Dim MemDB As C_DataBase

    Public Sub New(ByVal xMain As Mainserver, ByVal xMemDB As C_DataBase)
        Main = xMain
        MemDB = xMemDB
    End Sub

    ''' <summary>
    ''' sBuffer is the request as text and bReceive the same request as raw bytes. Each stage logs
    ''' to the list box and returns on failure, so nothing after a failed stage runs. The SQL insert
    ''' is the exception: its failure is logged after the file has already been written.
    ''' </summary>
    Public Sub attpholog(ByVal sBuffer As String, bReceive() As Byte)
        Dim P1 As Integer
        Dim sDATA As String
        Dim dataImg() As Byte
        Dim fileName, filePidNum As String
        Dim arrFile() As String
        Dim sDate As Date
        Try
            ' The body starts four characters after the first blank line (CR LF CR LF). The search
            ' starts at index 1.
            P1 = sBuffer.IndexOf(vbCrLf & vbCrLf, 1)
            sDATA = sBuffer.Substring(P1 + 4)
        Catch ex As Exception
            Main.WriteError_To_Listbox(SN & "-->Photo:IN:" & Format(Now, "dd-MMM-yyy HH:mm ") & ex.Message & "|" & ex.StackTrace)
            Exit Sub
        End Try
        ' An empty photo path from C_DataBase turns photo saving off without logging anything.
        If MemDB.pathPhoto.Trim = "" Then
            Exit Sub
        End If
        ImageName = ""
        Try
            ' Takes the text up to the first LF. With no LF, IndexOf returns -1, Substring throws,
            ' and the error is logged.
            ImageName = sDATA.Substring(0, sDATA.IndexOf(vbLf, 1))
        Catch ex As Exception
            Main.WriteError_To_Listbox(SN & "-->Photo:Image Name:" & Format(Now, "dd-MMM-yyy HH:mm ") & ex.Message & "|" & ex.StackTrace)
            Exit Sub
        End Try
        If Trim(ImageName) = "" Then
            Exit Sub
        End If
        Try
            Dim I As Integer = 0
            For J As Integer = 0 To bReceive.Length - 1
                I = J
                If bReceive(J) = 0 Then
                    Exit For
                End If
            Next
            I = I + 1
            ReDim dataImg(bReceive.Length - I - 1)
            System.Array.Copy(bReceive, I, dataImg, 0, bReceive.Length - I)
        Catch ex As Exception
            Main.WriteError_To_Listbox(SN & "-->Photo:Img Receive:" & Format(Now, "dd-MMM-yyy HH:mm ") & ex.Message & "|" & ex.StackTrace)
            Exit Sub
        End Try

        'PIN=1000110600-0 เลขไฟล์ 00
        'PIN=2018062910300-1 เลขไฟล์ 01
        'PIN=1000110600-55 เลขไฟล์ 55
        'PIN=10001106002 2 คือ ประตู

        ImageName = ImageName.Replace("PIN=", "")
        ' arrFile(0) is the 14-digit timestamp and arrFile(1), if present, is the number after the
        ' dash.
        arrFile = ImageName.Split("-")

        Try
            ' Builds the folder from the first 4 and next 4 characters. For "20180629103000-1" it
            ' is pathPhoto\SN\2018\0629.
            fileName = MemDB.pathPhoto & "\" & SN & "\" & arrFile(0).Substring(0, 4) & "\" & arrFile(0).Substring(4, 4)
            ' Rejects names whose resolved path falls outside the photo root, for example one
            ' containing ".." segments.
            If Not IsUnderPhotoPath(fileName) Then
                Main.WriteError_To_Listbox(SN & "-->Photo:File Name:" & Format(Now, "dd-MMM-yyy HH:mm ") & "Invalid image name " & ImageName)
                Exit Sub
            End If
        Catch ex As Exception
            Main.WriteError_To_Listbox(SN & "-->Photo:File Name:" & Format(Now, "dd-MMM-yyy HH:mm ") & ex.Message & "|" & ex.StackTrace)
            Exit Sub
        End Try

        Try
            ' MkDir throws when the folder already exists, so the error is ignored and an existing
            ' folder is reused.
            MkDir(fileName)
        Catch ex As Exception
        End Try

        Try
            MkDir(fileName & "\ID_Null")
        Catch ex As Exception
        End Try

        Try
            ' Without a dash the file goes to ID_Null, is named by the time digits "103000" and
            ' gets person number 0. With "-1" it becomes 0629\103000-1 and filePidNum is Val("1").
            If arrFile.Length = 1 Then
                fileName = fileName & "\ID_Null\" & arrFile(0).Substring(8)
                filePidNum = 0
            Else
                fileName = fileName & "\" & arrFile(0).Substring(8) & "-" & arrFile(1)
                filePidNum = Val(arrFile(1))
            End If
            ' Checked again because the appended file-name part also comes from the device.
            If Not IsUnderPhotoPath(fileName) Then
                Main.WriteError_To_Listbox(SN & "-->Photo:File Name(2):" & Format(Now, "dd-MMM-yyy HH:mm ") & "Invalid image name " & ImageName)
                Exit Sub
            End If

            ' Reads year, month, day, hour, minute and second at positions 0, 4, 6, 8, 10 and 12,
            ' so the stamp needs at least 14 digits. A short or invalid stamp throws and stops
            ' here, before any file is written.
            sDate = New Date(arrFile(0).Substring(0, 4), arrFile(0).Substring(4, 2), arrFile(0).Substring(6, 2), arrFile(0).Substring(8, 2), arrFile(0).Substring(10, 2), arrFile(0).Substring(12, 2))
        Catch ex As Exception
            Main.WriteError_To_Listbox(SN & "-->Photo:File Name(2):" & Format(Now, "dd-MMM-yyy HH:mm ") & ex.Message & "|" & ex.StackTrace)
            Exit Sub
        End Try
        Try
            ' An existing file with the same name is overwritten.
            IO.File.WriteAllBytes(fileName, dataImg)
        Catch ex As Exception
            Main.WriteError_To_Listbox(SN & "-->Photo:Save:" & Format(Now, "dd-MMM-yyy HH:mm ") & ex.Message & "|" & ex.StackTrace)
            Exit Sub
        End Try
        Try
            ' Stores the path relative to pathPhoto with forward slashes. With root D:\Photo,
            ' D:\Photo\A1\2018\0629\103000-1 becomes /A1/2018/0629/103000-1.
            Using SqlExec As New connExecute(MemDB.C_ConStr)
                SqlExec.sqlStr = " INSERT INTO ZFP_ShowPhoto(SN,DateI,PersonCardID,PathFile) VALUES(?,?,?,?)"
                SqlExec.cmdConnection()
                SqlExec.sqlParameter_Value("@p1", "NV", SN)
                SqlExec.sqlParameter_Value("@p2", "D", sDate)
                SqlExec.sqlParameter_Value("@p3", "NM", filePidNum)
                SqlExec.sqlParameter_Value("@p4", "NV", fileName.Replace(MemDB.pathPhoto, "").Replace("\", "/"))
                SqlExec.ExecuteNonQuery()
            End Using
        Catch ex As Exception
            Main.WriteError_To_Listbox(SN & "-->Photo:Sql:" & Format(Now, "dd-MMM-yyy HH:mm ") & ex.Message & "|" & ex.StackTrace)
        End Try


    End Sub

    ''' <summary>
    ''' Both paths are normalised with GetFullPath. The base gets exactly one trailing separator, so
    ''' a sibling such as D:\Photo2 does not match the base D:\Photo. The comparison ignores case.
    ''' </summary>
    Private Function IsUnderPhotoPath(ByVal xPath As String) As Boolean
        Dim basePath As String = IO.Path.GetFullPath(MemDB.pathPhoto).TrimEnd("\"c, "/"c) & IO.Path.DirectorySeparatorChar
        Dim fullPath As String = IO.Path.GetFullPath(xPath)
        Return fullPath.StartsWith(basePath, StringComparison.OrdinalIgnoreCase)
    End Function

End Class

''' <summary>
''' Turns a device's tab-separated user list into two SQL VALUES lists. usinlog resets the builders,
''' usinlogprocess feeds each line to saveusinlog, and usinlog then runs the person and
''' person-machine statements. The hash sets last for the life of the instance, so a PIN already
''' added in an earlier call is not added again.
''' </summary>
Public Class C_user
    Private TmpNameSQL As String
    Dim dr As DataRow
    Dim Dt As New DataTable

    Public SN As String
    Public MachID As String
    ''' <summary>
    ''' When False, the card field is read as hex with its bytes reversed and converted to a decimal
    ''' number.
    ''' </summary>
    Public chkNewFW As Boolean
    Dim Main As Mainserver
    Dim sb_UserInfo As System.Text.StringBuilder
    Dim sb_UserInfo2 As System.Text.StringBuilder
    ''' <summary>
    ''' CountAtLog equal to 1 means the next row is the first one, so it gets no leading comma. It
    ''' only increases when a new person-machine pair is added.
    ''' </summary>
    Dim CountAtLog As Integer, temp As String
    Dim MemDB As C_DataBase
    Dim iLoop As Integer = 0
    ''' <summary>
    ''' These fields hold the pieces of the line being parsed, shared by saveusinlog's two parsing
    ''' paths and its SQL building.
    ''' </summary>
    Dim UsInid As String
    Dim stillusin1 As String
    Dim usinnum1 As String
    Dim stillusin2 As String
    Dim usinnum2 As String
    Dim stillusin3 As String
    Dim usinnum3 As String
    Dim stillusin4 As String
    Dim usinnum4 As String
    Dim stillusin5 As String
    Dim usinnum5 As String
    Dim stillusin6 As String
    Dim usinnum6 As String
    Public Sub New(ByVal xMain As Mainserver, ByVal xMemDB As C_DataBase)
        Main = xMain
        MemDB = xMemDB
    End Sub
    ''' <summary>
    ''' Keys are "(pin)" and "(pin,MachID)" strings, used to drop duplicate rows across lines and
    ''' across calls.
    ''' </summary>
    Private chkHashPersonToMach As New HashSet(Of String)
    Private chkHashPerson As New HashSet(Of String)
    Public Sub usinlog(ByVal sBuffer As String)
        '------------------------------
        temp = sBuffer
        Dim P1 As Integer, sDATA As String
        Dim SqlCmdAll As String
        Try
            P1 = sBuffer.IndexOf(vbCrLf & vbCrLf, 1)
            sDATA = sBuffer.Substring(P1 + 4)
        Catch ex As Exception
            Main.WriteError_To_Listbox(SN & "-->User:IN:" & Format(Now, "dd-MMM-yyy HH:mm ") & ex.Message & "|" & ex.StackTrace)
            Exit Sub
        End Try
        sb_UserInfo = New System.Text.StringBuilder
        sb_UserInfo2 = New System.Text.StringBuilder
        CountAtLog = 1
        usinlogprocess(sDATA)
        SqlCmdAll = ""
        ' Open sits outside any Try, so a connection failure propagates to the caller. The
        ' connection is opened even when both lists are empty.
        Dim Conn As New SqlConnection(MemDB.C_ConStr)
        Conn.Open()
        Dim SqlCmd As SqlCommand
        If sb_UserInfo.ToString.Length <> 0 Then
            Try
                ' New persons are inserted only when Ck_TigerDB is False. NOT EXISTS on PersonID
                ' skips people already stored. The FnameT value goes into FnameE, and the MachID
                ' column of the list is not used.
                If MemDB.Ck_TigerDB = False Then
                    SqlCmdAll = " INSERT into ZFP_Person(PersonID,PersonCode,PersonCardID,FnameE,privilege_,pass_Word,CardProx ,group_,TZ) " & _
                    "SELECT  PersonID,PersonCode,PersonCardID,FnameT,privilege_,pass_Word,CardProx ,group_,TZ  FROM ( " & _
                    " select * from (values  " & sb_UserInfo.ToString & ") as em (PersonID,PersonCode,PersonCardID,FnameT,privilege_,pass_Word,CardProx, group_,TZ,MachID) " & _
                    ") as b " & _
                    " WHERE not exists (select * from ZFP_Person where ZFP_Person.PersonID=b.PersonID ) "
                    SqlCmd = New SqlCommand(SqlCmdAll, Conn)
                    SqlCmd.ExecuteNonQuery()
                End If
            Catch ex As Exception
                Main.WriteError_To_Listbox("User:Sql Person:" & Format(Now, "dd-MMM-yyy HH:mm ") & ex.Message() & "|" & ex.StackTrace & vbCrLf & SN & "-->" & SqlCmdAll)
            End Try
            Try
                ' Runs whatever Ck_TigerDB is. It refreshes privilege, password and card for rows
                ' whose PersonCardID matches the list's third column, which is the formatted code.
                ' Its errors are logged independently of the insert's.
                SqlCmdAll = " Update  ZFP_Person SET  ZFP_Person.privilege_=b.privilege_, " & _
                " ZFP_Person.pass_Word=b.pass_Word , ZFP_Person.CardProx =b.CardProx " & _
                "  FROM ZFP_Person inner join ( " & _
                " select * from (values  " & sb_UserInfo.ToString & ") as em (PersonID,PersonCode,PersonCardID,FnameT,privilege_,pass_Word,CardProx, group_,TZ,MachID) " & _
                ") as b on ZFP_Person.PersonCardID = b.PersonCardID  "
                SqlCmd = New SqlCommand(SqlCmdAll, Conn)
                SqlCmd.ExecuteNonQuery()
            Catch ex As Exception
                Main.WriteError_To_Listbox("User:Sql Person:" & Format(Now, "dd-MMM-yyy HH:mm ") & ex.Message() & "|" & ex.StackTrace & vbCrLf & SN & "-->" & SqlCmdAll)
            End Try
        End If
        '------------------------------------------------------
        If sb_UserInfo2.ToString.Length <> 0 Then
            Try
                ' Adds only the (PersonCardID, MachID) pairs not already linked.
                SqlCmdAll = " INSERT into ZFP_Person_Machine(PersonCardID,MachID) " & _
                           "SELECT PersonCardID,MachID  FROM ( " & _
                           " select * from (values  " & sb_UserInfo2.ToString & ") as em (PersonCardID,MachID) " & _
                           ") as b " & _
                           " WHERE not exists (select * from ZFP_Person_Machine where ZFP_Person_Machine.PersonCardID=b.PersonCardID  and ZFP_Person_Machine.MachID=b.MachID )"
                SqlCmd = New SqlCommand(SqlCmdAll, Conn)
                SqlCmd.ExecuteNonQuery()
            Catch ex As Exception
                Main.WriteError_To_Listbox("User:Sql Machine:" & Format(Now, "dd-MMM-yyy HH:mm ") & ex.Message() & "|" & ex.StackTrace & vbCrLf & SN & "-->" & SqlCmdAll)
            End Try
        End If
        Conn.Close()
    End Sub

    ''' <summary>
    ''' Splits on LF and sends each non-blank line to saveusinlog. Blank lines still count toward
    ''' the 500-line cap, and past the cap the raw request is dumped and processing stops. Rows
    ''' built before a stop stay in the builders and are still written by usinlog. The "exit loop"
    ''' exception from saveusinlog is caught here, which ends the remaining lines.
    ''' </summary>
    Public Sub usinlogprocess(ByVal sBuffer As String)
        Dim astr() As String
        iLoop = 0
        Try
            astr = sBuffer.Split(vbLf)
            For Each singlestr As String In astr
                iLoop += 1
                If iLoop > 500 Then
                    Main.WriteError_To_Listbox(SN & "-->" & Format(Now, "dd-MMM-yyy HH:mm ") & " User Loop Error ")
                    Dim ErrorPath As String = Application.StartupPath & "\ErrorFile\" & Format(Now, "dd-MMM-yyyy HH-mm-ss") & "ErrorUserOverLoop" & SN & ".txt"
                    IO.File.AppendAllText(ErrorPath, temp & vbCrLf, System.Text.Encoding.UTF8)
                    Exit Sub
                End If
                If singlestr.Trim = "" Then
                    Continue For
                End If
                saveusinlog(singlestr)
            Next
        Catch ex As Exception
            Dim ErrorPath As String = Application.StartupPath & "\ErrorFile\" & Format(Now, "dd-MMM-yyyy HH-mm-ss") & "Errorusinlogprocess" & SN & ".txt"
            temp = ex.Message & vbCrLf & ex.StackTrace & vbCrLf & temp
            IO.File.AppendAllText(ErrorPath, temp & vbCrLf, System.Text.Encoding.UTF8)
        End Try

    End Sub
    ''' <summary>
    ''' A line is handled only when "PIN" appears after position 0. The first path expects the
    ''' fields in the order PIN, Name, Pri, Passwd, Card, Grp, TZ, and keeps the first 19 characters
    ''' of TZ.
    ''' </summary>
    Public Sub saveusinlog(ByVal usinlog As String)
        usinlog = usinlog & ""
        Try
            If usinlog.IndexOf("PIN", 0) > 0 Then
                Try
                    UsInid = usinlog.Substring(0, usinlog.IndexOf(vbTab, 0))
                    stillusin1 = usinlog.Substring(usinlog.IndexOf(vbTab, 0) + 1)
                    usinnum1 = stillusin1.Substring(0, stillusin1.IndexOf(vbTab, 0))
                    stillusin2 = stillusin1.Substring(stillusin1.IndexOf(vbTab, 0) + 1)
                    usinnum2 = stillusin2.Substring(0, stillusin2.IndexOf(vbTab, 0))
                    stillusin3 = stillusin2.Substring(stillusin2.IndexOf(vbTab, 0) + 1)
                    usinnum3 = stillusin3.Substring(0, stillusin3.IndexOf(vbTab, 0))
                    stillusin4 = stillusin3.Substring(stillusin3.IndexOf(vbTab, 0) + 1)
                    usinnum4 = stillusin4.Substring(0, stillusin4.IndexOf(vbTab, 0))
                    stillusin5 = stillusin4.Substring(stillusin4.IndexOf(vbTab, 0) + 1)
                    usinnum5 = stillusin5.Substring(0, stillusin5.IndexOf(vbTab, 0))
                    stillusin6 = stillusin5.Substring(stillusin5.IndexOf(vbTab, 0) + 1)
                    usinnum6 = stillusin6.Substring(0, 19)
                Catch ex As Exception
                    UsInid = usinlog.Substring(0, usinlog.IndexOf(vbTab, 0))
                    stillusin1 = usinlog.Substring(usinlog.IndexOf(vbTab, 0) + 1)
                    usinnum1 = stillusin1.Substring(0, stillusin1.IndexOf(vbTab, 0))
                    stillusin2 = stillusin1.Substring(stillusin1.IndexOf(vbTab, 0) + 1)
                    usinnum3 = stillusin2.Substring(0, stillusin2.IndexOf(vbTab, 0))
                    stillusin3 = stillusin2.Substring(stillusin2.IndexOf(vbTab, 0) + 1)
                    usinnum4 = stillusin3.Substring(0, stillusin3.IndexOf(vbTab, 0))
                    stillusin4 = stillusin3.Substring(stillusin3.IndexOf(vbTab, 0) + 1)
                    usinnum5 = stillusin4.Substring(0, stillusin4.IndexOf(vbTab, 0))
                    stillusin5 = stillusin4.Substring(stillusin4.IndexOf(vbTab, 0) + 1)
                    usinnum6 = stillusin5.Substring(0, 19)
                    stillusin6 = stillusin5.Substring(stillusin5.IndexOf(vbTab, 0) + 1)
                    usinnum2 = stillusin6
                End Try
                Try
                    ' Strips the "Card=" label and the brackets, leaving only hex digits.
                    usinnum4 = usinnum4.Replace("Card=", "")
                    usinnum4 = usinnum4.Replace("[", "")
                    usinnum4 = usinnum4.Replace("]", "")
                    If chkNewFW = False Then
                        If Trim(usinnum4 & "") <> "" Then
                            Try
                                ' Reverses four hex bytes and converts them. "12345678" becomes
                                ' "78563412", which is 2018915346. A zero result becomes an empty
                                ' card.
                                usinnum4 = usinnum4.Substring(6, 2) & usinnum4.Substring(4, 2) & usinnum4.Substring(2, 2) & usinnum4.Substring(0, 2)
                                usinnum4 = Convert.ToInt64(usinnum4, 16)
                                If Val(usinnum4 & "") = 0 Then
                                    usinnum4 = ""
                                End If
                            Catch ex As Exception
                                ' Runs when the eight-digit form fails and reverses three bytes
                                ' instead. "123456" becomes "563412", which is 5649426. Any
                                ' failure here reaches the outer Catch, which clears the card.
                                usinnum4 = usinnum4.Substring(4, 2) & usinnum4.Substring(2, 2) & usinnum4.Substring(0, 2)
                                usinnum4 = Convert.ToInt64(usinnum4, 16)
                                If Val(usinnum4 & "") = 0 Then
                                    usinnum4 = ""
                                End If
                            End Try
                        End If
                    End If


                Catch ex As Exception
                    usinnum4 = ""
                End Try
                ' Single quotes are doubled because the values are pasted into SQL string
                ' literals.
                usinnum1 = usinnum1.Replace("'", "''")
                usinnum2 = usinnum2.Replace("'", "''")
                usinnum3 = usinnum3.Replace("'", "''")
                usinnum4 = usinnum4.Replace("'", "''")
                usinnum5 = usinnum5.Replace("'", "''")
                usinnum6 = usinnum6.Replace("'", "''")
                ' The PIN is Val of the text after "USER PIN=". The row is (pin, code, code, name,
                ' pri, password, card, group, TZ, MachID), and the code is the PIN formatted with
                ' formatpersonCode, so 42 with "00000" gives "00042".
                If chkHashPerson.Add("(" & Val(UsInid.Replace("USER PIN=", "")) & ")") = True Then
                    If CountAtLog = 1 Then
                        sb_UserInfo.AppendLine("(" & Val(UsInid.Replace("USER PIN=", "")) & ",'" & Format(Val(UsInid.Replace("USER PIN=", "")), MemDB.formatpersonCode) & _
                                               "','" & Format(Val(UsInid.Replace("USER PIN=", "")), MemDB.formatpersonCode) & _
                                               "','" & usinnum1.Replace("Name=", "") & "','" & usinnum2.Replace("Pri=", "") & "','" & usinnum3.Replace("Passwd=", "") &
                                               "','" & usinnum4 & "','" & usinnum5.Replace("Grp=", "") & "','" & usinnum6.Replace("TZ=", "") & "'," & MachID & ")")
                    Else
                        sb_UserInfo.AppendLine(",(" & Val(UsInid.Replace("USER PIN=", "")) & ",'" & Format(Val(UsInid.Replace("USER PIN=", "")), MemDB.formatpersonCode) & _
                                               "','" & Format(Val(UsInid.Replace("USER PIN=", "")), MemDB.formatpersonCode) & _
                                               "','" & usinnum1.Replace("Name=", "") & "','" & usinnum2.Replace("Pri=", "") & "','" & usinnum3.Replace("Passwd=", "") &
                                               "','" & usinnum4 & "','" & usinnum5.Replace("Grp=", "") & "','" & usinnum6.Replace("TZ=", "") & "'," & MachID & ")")
                    End If
                End If
                ' CountAtLog is incremented only here, so it also decides the comma for the next
                ' sb_UserInfo row.
                If chkHashPersonToMach.Add("(" & Val(UsInid.Replace("USER PIN=", "")) & "," & MachID & ")") = True Then
                    If CountAtLog = 1 Then
                        sb_UserInfo2.AppendLine("(" & Val(UsInid.Replace("USER PIN=", "")) & "," & MachID & ")")
                    Else
                        sb_UserInfo2.AppendLine(",(" & Val(UsInid.Replace("USER PIN=", "")) & "," & MachID & ")")
                    End If
                    CountAtLog += 1
                End If
            End If
        Catch ex As Exception
            ' Logs the error, appends the raw request, the line number and the failing line to a
            ' dump file, then throws so usinlogprocess stops reading lines.
            Main.WriteError_To_Listbox(SN & "-->User:Save:" & Format(Now, "dd-MMM-yyy HH:mm ") & ex.Message & "|" & ex.StackTrace)
            Dim ErrorPath As String = Application.StartupPath & "\ErrorFile\" & Format(Now, "dd-MMM-yyyy HH-mm-ss") & "ErrorUsinlog" & SN & ".txt"
            IO.File.AppendAllText(ErrorPath, temp & vbCrLf & "---xxxxxxxxxx---:" & iLoop & vbCrLf & usinlog & vbCrLf & usinlog.Length, System.Text.Encoding.UTF8)
            Throw New System.Exception("exit loop")
        End Try
    End Sub
End Class

''' <summary>
''' Loads one database's settings: the person code format, the case number, the photo root, the
''' TigerDB and Line notify flags, and the send language. Each loaded instance is cached in a shared
''' dictionary keyed by database name.
''' </summary>
Public Class C_DataBase
    Public TDBName As String
    Public formatpersonCode As String = ""
    Public Ck_Case As Integer = 1
    Public pathPhoto As String = ""
    Public Ck_TigerDB As Boolean = False
    Public Ck_LineNotify As Boolean = False
    ''' <summary>
    ''' Shared by every instance and created by the first constructor. Lookups in CheckDataBase go
    ''' through it.
    ''' </summary>
    Public Shared MemDB As Dictionary(Of String, C_DataBase)
    Public Service_LineNotify As New C_LineAPINotify
    Public SendLang As String = "E"
    Public C_ConStr As String = ""

    Dim Main As Mainserver
    Public Sub New(ByVal xMain As Mainserver)
        Main = xMain
        If IsNothing(MemDB) Then MemDB = New Dictionary(Of String, C_DataBase)
    End Sub
    ''' <summary>
    ''' For a known name it returns the cached instance and leaves this one untouched. Otherwise it
    ''' fills this instance from three queries, each in its own Try so one failure keeps the earlier
    ''' defaults, then sets up Line notify and caches itself.
    ''' </summary>
    Public Function CheckDataBase(ByVal xDB As String, ByVal ConStr As String) As C_DataBase
        Dim DrADO As IDataReader
        If MemDB.ContainsKey(xDB) Then
            Return MemDB(xDB)
        Else

            TDBName = xDB
            ' An empty ConStr keeps the earlier C_ConStr, but the queries below always use the
            ' ConStr argument.
            If ConStr <> "" Then C_ConStr = ConStr
            Try
                Using connEx As New connExecute(ConStr)
                    connEx.Open()
                    DrADO = connEx.ExecuteReader("select * from ZFP_ExportFormat where ExportID=4 ", Nothing, CommandBehavior.Default)
                    ' Defaults to "00000", and the last row read wins. Errors are ignored, and a
                    ' blank result falls back to "00000".
                    formatpersonCode = "00000"
                    While DrADO.Read()
                        formatpersonCode = DrADO("FormatText") & ""
                    End While
                    DrADO.Close()
                End Using
            Catch ex As Exception
            End Try
            If formatpersonCode.Trim = "" Then formatpersonCode = "00000"
            Try
                Using connEx As New connExecute(ConStr)
                    connEx.Open()
                    DrADO = connEx.ExecuteReader("select top 1 * from ZFM_Case ", Nothing, CommandBehavior.Default)
                    While DrADO.Read()
                        ' Keeps the last row's Tcase value, and 1 remains the default with no
                        ' rows. The value 23 triggers CreatTable.
                        Ck_Case = Val(DrADO("Tcase") & "")
                    End While
                    If Ck_Case = 23 Then CreatTable(ConStr)
                    DrADO.Close()
                End Using
            Catch ex As Exception
            End Try

            Try
                Using connEx As New connExecute(ConStr)
                    connEx.Open()
                    DrADO = connEx.ExecuteReader("select * from ZFM_ConfigServer Where id=1", Nothing, CommandBehavior.Default)
                    While DrADO.Read()
                        ' Reads only the row with id 1. Any read failure, such as a null
                        ' Ck_TigerDB, clears pathPhoto, which makes C_Photo skip saving.
                        pathPhoto = DrADO("Path_server") & ""

                        If DrADO("Ck_TigerDB") = True Then
                            Ck_TigerDB = True
                        Else
                            Ck_TigerDB = False
                        End If
                        Try
                            Ck_LineNotify = DrADO("Ck_LineNotify")
                        Catch ex As Exception
                            Ck_LineNotify = False
                        End Try
                        Try
                            SendLang = DrADO("SendLang") & ""
                        Catch ex As Exception
                            SendLang = "E"
                        End Try
                    End While
                    DrADO.Close()
                End Using
            Catch ex As Exception
                pathPhoto = ""
            End Try
            ' These steps run in order with this instance as context. Any exception turns Line
            ' notify off for this database.
            If Ck_LineNotify = True Then
                Try
                    Service_LineNotify.LoadRegistyLine()
                    Service_LineNotify.GET_TypeDatabaseNotify(1, Me)
                    Service_LineNotify.UpdateVB6_ID_Card()
                    Service_LineNotify.LoadMemLine(Me)
                Catch ex As Exception
                    Ck_LineNotify = False
                End Try
            End If

            ' An empty name is never cached, so the next call for it reloads everything.
            If TDBName <> "" Then MemDB.Add(xDB, Me)
            Return Me
        End If
    End Function
    ''' <summary>
    ''' Creates ZFP_TimeAll keyed on SN and DateI, with CommitTime defaulting to getdate(). Errors
    ''' such as the table already existing are ignored, and the connection is closed either way.
    ''' </summary>
    Public Sub CreatTable(ByVal conn As String)
        Dim SqlExec As New connExecute(conn)
        Try
            SqlExec.sqlStr = "CREATE TABLE [ZFP_TimeAll](" & _
       "[SN] [nvarchar](50) NOT NULL," & _
       "[DateI] [datetime] NOT NULL," & _
       "[PersonCardID] [numeric](18, 0) NULL," & _
       "[InOutMode] [nvarchar](50) NULL," & _
       "[VerifyMode] [numeric](18, 0) NULL," & _
       "[CommitTime] [datetime] NULL," & _
       "CONSTRAINT [PK_ZFP_TimeAll] PRIMARY KEY CLUSTERED (" & _
      "[SN] ASC," & _
      "[DateI] ASC " & _
      ") ON [PRIMARY] " & _
      ") ON [PRIMARY] " & _
      "ALTER TABLE [ZFP_TimeAll] ADD CONSTRAINT [DF_ZFP_TimeAll_CommitTime]  DEFAULT (getdate()) FOR [CommitTime] "
            SqlExec.cmdConnection()
            SqlExec.ExecuteNonQuery()

        Catch ex As Exception
        End Try
        SqlExec.Close()
    End Sub

End Class
