''' <summary>
''' Takes a text buffer sent by one machine, skips the header up to the first blank line, and sends
''' each remaining line by its key text to an operation-log, user, fingerprint or face handler.
''' Operation-log and user lines are collected as SQL VALUES rows in StringBuilders, and oplog then
''' writes them as set-based INSERT … WHERE NOT EXISTS and UPDATE statements. Fingerprint and face
''' lines are written at once, one parameterized upsert per line. SN, MachID and chkNewFW are read
''' while lines are parsed, so they must be set before oplog is called. The HashSets live as long as
''' the instance, so a row already queued by an earlier call is not queued again.
''' </summary>
Public Class C_oplog
    Private TmpNameSQL As String
    Private dr As DataRow
    Public SN As String
    Public MachID As String
    ''' <summary>
    ''' When False, card numbers are read as byte-reversed hexadecimal and turned into decimal; when
    ''' True they are kept as sent.
    ''' </summary>
    Public chkNewFW As Boolean
    ''' <summary>
    ''' VALUES rows for ZFP_OpLogManchine, rebuilt on each oplog call; each row is (MachID, time,
    ''' type, running number).
    ''' </summary>
    Private sb As System.Text.StringBuilder
    ''' <summary>
    ''' Running 1-based row number: row 1 gets no leading comma, and the number is also written as
    ''' Opt_ID so the insert keeps the line order.
    ''' </summary>
    Private CountAtLog As Integer
    Private sb_UserInfo As System.Text.StringBuilder
    Private sb_UserInfo2 As System.Text.StringBuilder
    ''' <summary>
    ''' Decides the leading comma in both user builders, but it only goes up when a new
    ''' person-to-machine pair is added.
    ''' </summary>
    Private CountUserInfo As Integer
    Private Main As Mainserver
    ''' <summary>
    ''' Raw buffer of the current call, written to error files; the error handlers put exception
    ''' text in front of it.
    ''' </summary>
    Private temp As String
    Dim MemDB As C_DataBase
    ''' <summary>
    ''' Count of lines seen in the current oplogprocess call, also written to the fingerprint and
    ''' face error files.
    ''' </summary>
    Dim iLoop As Integer = 0
    ''' <summary>
    ''' These sets are created with the instance and no method here clears them, so their keys stop
    ''' duplicate rows across every call on this object.
    ''' </summary>
    Dim chkHashTime As New HashSet(Of String)
    Dim chkHashPersonToMach As New HashSet(Of String)
    Dim chkHashPerson As New HashSet(Of String)


    Public Sub New(ByVal xMain As Mainserver, ByVal xMemDB As C_DataBase)
        Main = xMain
        MemDB = xMemDB
    End Sub

    ''' <summary>
    ''' Returns False if the header can't be cut, if the op-log insert fails, or if the user-info
    ''' block fails outside its inner handlers; failures in the person insert, update, link insert,
    ''' fingerprint and face steps are only logged.
    ''' </summary>
    Public Function oplog(ByVal sBuffer As String) As Boolean
        Dim strSQL As String
        Dim ckTP As Boolean = True
        temp = sBuffer
        Dim i As Integer
        Dim str1 As String
        Try
            ' The search starts at index 1, and +4 skips the CRLF CRLF pair. If no blank line is
            ' found, i is -1 and the body starts at index 3, so only a null buffer or one shorter
            ' than three characters ends up in the Catch.
            i = sBuffer.IndexOf(vbCrLf + vbCrLf, 1)
            str1 = sBuffer.Substring(i + 4)
        Catch ex As Exception
            ckTP = False
            Main.WriteError_To_Listbox(SN & "-->Oplog:IN:" & Format(Now, "dd-MMM-yyy HH:mm ") & ex.Message & "|" & ex.StackTrace)
            GoTo Fi
        End Try

        ' Builders and counters are reset here, before parsing, because the handlers append to
        ' them and the comma logic depends on the counters starting at 1.
        sb = New System.Text.StringBuilder
        CountAtLog = 1
        sb_UserInfo = New System.Text.StringBuilder
        sb_UserInfo2 = New System.Text.StringBuilder
        CountUserInfo = 1
        oplogprocess(str1)

        If sb.ToString.Length <> 0 Then
            Try
                ' The VALUES list is aliased em with four columns; Opt_ID is used only for
                ' ordering. Rows whose machine, time and type already exist are skipped.
                strSQL = " INSERT into ZFP_OpLogManchine(MachID,OPTime,OptypeID) SELECT   MachID,OPTime,OptypeID  FROM (  select * from (values  " & _
                    sb.ToString & ") as em (MachID,OPTime,OptypeID,Opt_ID) ) as b  WHERE not exists (select * from ZFP_OpLogManchine where ZFP_OpLogManchine.MachID=b.MachID and  " & _
                    "ZFP_OpLogManchine.OPTime=b.OPTime  and  ZFP_OpLogManchine.OptypeID=b.OptypeID  )  order by  b.Opt_ID "

                Using sCon As SqlClient.SqlConnection = New SqlClient.SqlConnection(MemDB.C_ConStr)
                    sCon.Open()
                    Dim sCmd As SqlClient.SqlCommand = New SqlClient.SqlCommand(strSQL, sCon)

                    sCmd.ExecuteNonQuery()
                End Using
            Catch ex As Exception
                ckTP = False
                Main.WriteError_To_Listbox(SN & "-->Optlog:Sql:" & Format(Now, "dd-MMM-yyy HH:mm ") & ex.Message & "|" & ex.StackTrace & ":" & strSQL)
            End Try
        End If

        Try
            If sb_UserInfo.ToString.Length <> 0 Then
                ' One connection is opened by hand and shared by the person insert, person update
                ' and link insert, then closed after all three.
                Dim usr_infoCon As SqlClient.SqlConnection = New SqlClient.SqlConnection(MemDB.C_ConStr)
                usr_infoCon.Open()

                Dim usr_infoCmd As SqlClient.SqlCommand

                Try
                    ' The person insert runs only when Ck_TigerDB is False. SendLang "T" puts the
                    ' name into FnameT, any other value into FnameE. The MachID column of each row
                    ' is not inserted, and a PersonID that already exists is left alone.
                    If MemDB.Ck_TigerDB = False Then
                        If MemDB.SendLang = "T" Then
                            strSQL = " INSERT into ZFP_Person(PersonID,PersonCode,PersonCardID,FnameT,privilege_,pass_Word,CardProx ,group_,TZ) SELECT " & _
                                " PersonID,PersonCode,PersonCardID,FnameT,privilege_,pass_Word,CardProx ,group_,TZ  FROM (  select * from (values  " & _
                             sb_UserInfo.ToString & ") as em (PersonID,PersonCode,PersonCardID,FnameT,privilege_,pass_Word,CardProx, group_,TZ,MachID) ) as b  WHERE not exists " & _
                                "(select * from ZFP_Person where ZFP_Person.PersonID=b.PersonID ) "
                        Else
                            strSQL = " INSERT into ZFP_Person(PersonID,PersonCode,PersonCardID,FnameE,privilege_,pass_Word,CardProx ,group_,TZ) SELECT " & _
                               " PersonID,PersonCode,PersonCardID,FnameE,privilege_,pass_Word,CardProx ,group_,TZ  FROM (  select * from (values  " & _
                            sb_UserInfo.ToString & ") as em (PersonID,PersonCode,PersonCardID,FnameE,privilege_,pass_Word,CardProx, group_,TZ,MachID) ) as b  WHERE not exists " & _
                               "(select * from ZFP_Person where ZFP_Person.PersonID=b.PersonID ) "
                        End If

                        usr_infoCmd = New SqlClient.SqlCommand(strSQL, usr_infoCon)

                        usr_infoCmd.ExecuteNonQuery()
                    End If
                Catch ex As Exception
                    Main.WriteError_To_Listbox("User:Sql Person:" & Format(Now, "dd-MMM-yyy HH:mm ") & ex.Message & "|" & ex.StackTrace & vbCrLf & SN & "-->" & strSQL)
                End Try


                Try
                    ' When Ck_Case is 18 the update is skipped. Otherwise privilege, password and
                    ' card of existing persons are overwritten from the rows, matched on
                    ' PersonCardID, which here is the PIN formatted with formatpersonCode.
                    If MemDB.Ck_Case = 18 Then
                    Else
                        strSQL = " Update  ZFP_Person SET  ZFP_Person.privilege_=b.privilege_, ZFP_Person.pass_Word=b.pass_Word , " & _
                                         "ZFP_Person.CardProx =b.CardProx " & _
                                        "FROM ZFP_Person inner join (  " & _
                                          "select * from (values  " & _
                                           sb_UserInfo.ToString & ") as em (PersonID,PersonCode,PersonCardID,FnameT,privilege_,pass_Word,CardProx, group_,TZ,MachID) ) as b on " & _
                                           "ZFP_Person.PersonCardID = b.PersonCardID  "

                        usr_infoCmd = New SqlClient.SqlCommand(strSQL, usr_infoCon)

                        usr_infoCmd.ExecuteNonQuery()
                    End If

                Catch ex As Exception
                    Main.WriteError_To_Listbox("User:Sql Person:" & Format(Now, "dd-MMM-yyy HH:mm ") & ex.Message & "|" & ex.StackTrace & vbCrLf & SN & "-->" & strSQL)
                End Try


                ' Links each person to this machine, skipping pairs already stored; PersonCardID
                ' here is the number from Val, without formatpersonCode applied.
                If sb_UserInfo2.ToString.Length <> 0 Then
                    Try
                        strSQL = " INSERT into ZFP_Person_Machine(PersonCardID,MachID) SELECT PersonCardID,MachID  FROM (  " & _
                                                "select * from (values  " & _
                                                sb_UserInfo2.ToString & _
                                                ") as em (PersonCardID,MachID) ) as b  WHERE not exists " & _
                                                  "(select * from ZFP_Person_Machine where ZFP_Person_Machine.PersonCardID=b.PersonCardID  " & _
                                                   "and ZFP_Person_Machine.MachID=b.MachID )"

                        usr_infoCmd = New SqlClient.SqlCommand(strSQL, usr_infoCon)
                        usr_infoCmd.ExecuteNonQuery()

                    Catch ex As Exception
                        Main.WriteError_To_Listbox("User:Sql Machine:" & Format(Now, "dd-MMM-yyy HH:mm ") & ex.Message & "|" & ex.StackTrace & vbCrLf & SN & "-->" & strSQL)
                    End Try

                End If
                usr_infoCon.Close()
            End If
        Catch ex As Exception
            ckTP = False
            Main.WriteError_To_Listbox(SN & "-->User:Sql:" & Format(Now, "dd-MMM-yyy HH:mm ") & ex.Message & "|" & ex.StackTrace)
        End Try


' Target of the GoTo when the header can't be cut; nothing is written to the database on that
' path.
Fi:
        Return ckTP
    End Function


    ''' <summary>
    ''' Each line is passed to exactly one handler. An exception thrown by a handler, such as the
    ''' "exit loop" from the fingerprint and face parsers, ends the loop here, so the remaining
    ''' lines are not processed and the buffer is dumped to a file.
    ''' </summary>
    Private Sub oplogprocess(ByVal sBuffer As String)
        iLoop = 0
        Try

            ' CRLF is turned into LF first, so either line ending splits the same way.
            Dim values() As String = sBuffer.Replace(vbCrLf, vbLf).Split(vbLf)
            For Each line As String In values
                iLoop += 1
                If iLoop > 500 Then
                    Main.WriteError_To_Listbox(SN & "-->" & Format(Now, "dd-MMM-yyy HH:mm ") & " Opt Loop Error ")

                    Dim fileName As String = Application.StartupPath + "\ErrorFile\" + Format(Now, "dd-MMM-yyyy HH-mm-ss") + "ErrorOptOverLoop" & SN & ".txt"
                    System.IO.File.AppendAllText(fileName, temp + vbNewLine, System.Text.Encoding.UTF8)
                    Exit Sub
                End If
                ' The first blank line ends the body, so the test on the next line always passes.
                If line.Trim = "" Then Exit For
                If line.Trim.Length <> 0 Then
                    ' Key texts are tested in this order, so a line holding "USER PIN" goes to the
                    ' user handler even if it also holds another key.
                    If InStr(line, "USER PIN") > 0 Then
                        saveusinlog(line)
                    ElseIf InStr(line, "FP PIN") > 0 Then
                        saveenfplog(line)
                    ElseIf InStr(line, "FACE PIN") > 0 Then
                        saveFacelog(line)
                    Else
                        saveoplog(line)
                    End If
                End If
            Next

        Catch ex As Exception
            Dim fileName As String = Application.StartupPath + "\ErrorFile\" + Format(Now, "dd-MMM-yyyy HH-mm-ss") + "Errorenoplogprocess" & SN & ".txt"
            temp = ex.Message + vbNewLine + ex.StackTrace + vbNewLine + temp
            System.IO.File.AppendAllText(fileName, temp + vbNewLine, System.Text.Encoding.UTF8)
        End Try
    End Sub

    ''' <summary>
    ''' Splits a tab-separated line into seven fields but uses only the first (type) and the third
    ''' (time); any parse error drops the line without logging. IndexOf(vbTab, 1) starts at index 1,
    ''' so a tab at index 0 is not found.
    ''' </summary>
    Private Sub saveoplog(ByVal oplog As String)
        Try
            Dim i, str As String

            i = oplog.Substring(0, oplog.IndexOf(vbTab, 1))
            ' The type follows a six-character prefix: a first field of six prefix characters
            ' followed by 4 gives OptypeID 4.
            str = i.Substring(6)
            Dim str1, time, str2, OId, str3, Mid, str4, f, str5, s, str6, v As String
            str1 = oplog.Substring(oplog.IndexOf(vbTab, 1) + 1)
            OId = str1.Substring(0, str1.IndexOf(vbTab, 1))
            str2 = str1.Substring(str1.IndexOf(vbTab, 1) + 1)
            time = str2.Substring(0, str2.IndexOf(vbTab, 1))
            str3 = str2.Substring(str2.IndexOf(vbTab, 1) + 1)
            Mid = str3.Substring(0, str3.IndexOf(vbTab, 1))
            str4 = str3.Substring(str3.IndexOf(vbTab, 1) + 1)
            f = str4.Substring(0, str4.IndexOf(vbTab, 1))

            str5 = str4.Substring(str4.IndexOf(vbTab, 1) + 1)
            s = str5.Substring(0, str5.IndexOf(vbTab, 1))

            str6 = str5.Substring(str5.IndexOf(vbTab, 1) + 1)
            v = str6
            Dim OptypeID As String = str.TrimEnd

            Dim zx_date As DateTime = DateTime.Parse(time, ModulClass.cien)
            ' The key holds the parsed time and the numeric type, taken before the fixed-time
            ' check below, so a repeat of the same time and type, in this call or an earlier one,
            ' is dropped.
            If chkHashTime.Add(zx_date.ToString("yyyy-MM-dd HH:mm:ss", ModulClass.cien) & "'," & Val(OptypeID)) = False Then Exit Sub


            Dim ckadd As String
            ' When the machine sends this fixed time, the current time with seconds set to zero is
            ' stored instead, and the type is forced to 21.
            If zx_date.ToString("yyyy-MM-dd HH:mm:ss", ModulClass.cien) = "2000-01-01 00:00:00" Then
                ckadd = New Date(Now.Year, Now.Month, Now.Day, Now.Hour, Now.Minute, 0).ToString("yyyy-MM-dd HH:mm:ss", ModulClass.cien)
                OptypeID = 21
            Else
                ckadd = zx_date.ToString("yyyy-MM-dd HH:mm:ss", ModulClass.cien)
            End If


            ' The comma comes before every row after the first, so the builder forms one valid
            ' VALUES list.
            If CountAtLog = 1 Then
                sb.AppendLine("(" & MachID & ",'" & ckadd & "'," & Val(OptypeID) & "," & CountAtLog & ")")
            Else
                sb.AppendLine(",(" & MachID & ",'" & ckadd & "'," & Val(OptypeID) & "," & CountAtLog & ")")
            End If
            CountAtLog += 1

        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' These fields hold the parts of the last user line parsed and are overwritten on each call.
    ''' </summary>
    Dim UsInid, stillusin1, usinnum1, stillusin2, usinnum2, stillusin3, usinnum3, stillusin4, usinnum4, stillusin5, usinnum5, stillusin6, usinnum6 As String
    Dim returnList As New List(Of String)
    ''' <summary>
    ''' Parses a user line and queues a person row and a person-to-machine row, each at most once
    ''' per instance. The normal layout is PIN, Name, Pri, Passwd, Card, Grp, TZ. If it fails, the
    ''' Catch reads PIN, Name, Passwd, Card, Grp, TZ, Pri, with TZ taken as 19 characters and Pri as
    ''' the rest.
    ''' </summary>
    Public Sub saveusinlog(ByVal usinlog As String)
        usinlog = If(usinlog, "")
        Try
            ' Needs "PIN" after position 0; a line starting with "PIN" is ignored.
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
                    ' Exactly 19 characters are taken; a shorter tail throws and the alternate
                    ' layout is tried.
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
                    ' Removes the "Card=" prefix and brackets, so only the card digits are left.
                    usinnum4 = usinnum4.Replace("Card=", "")
                    usinnum4 = usinnum4.Replace("[", "")
                    usinnum4 = usinnum4.Replace("]", "")

                    If chkNewFW = False Then
                        If Trim(usinnum4 & "") <> "" Then
                            Try
                                ' Old firmware sends the card as little-endian hex bytes:
                                ' "78563412" is reordered to "12345678", which gives 305419896. A
                                ' zero result is stored as empty.
                                usinnum4 = usinnum4.Substring(6, 2) & usinnum4.Substring(4, 2) & usinnum4.Substring(2, 2) & usinnum4.Substring(0, 2)
                                usinnum4 = Convert.ToInt64(usinnum4, 16)
                                If Val(usinnum4 & "") = 0 Then usinnum4 = ""
                            Catch ex As Exception
                                ' Used when the card has fewer than 8 characters: "563412" becomes
                                ' "123456", which gives 1193046. If this also fails, the outer
                                ' Catch leaves the card empty.
                                usinnum4 = usinnum4.Substring(4, 2) & usinnum4.Substring(2, 2) & usinnum4.Substring(0, 2)
                                usinnum4 = Convert.ToInt64(usinnum4, 16)
                                If Val(usinnum4 & "") = 0 Then usinnum4 = ""
                            End Try
                        End If
                    End If


                Catch ex As Exception
                    usinnum4 = ""
                End Try


                ' Val turns the PIN into a number, so "USER PIN=007" and "USER PIN=7" give the
                ' same key and one row. PersonCode and PersonCardID both get that number formatted
                ' with formatpersonCode, and quotes are doubled for the SQL literal.
                If chkHashPerson.Add("(" & Val(UsInid.Replace("USER PIN=", "")) & ")") = True Then
                    If CountUserInfo = 1 Then
                        sb_UserInfo.AppendLine("(" & Val(UsInid.Replace("USER PIN=", "")) & ",'" & Format(Val(UsInid.Replace("USER PIN=", "")), MemDB.formatpersonCode) & "','" & Format(Val(UsInid.Replace("USER PIN=", "")), MemDB.formatpersonCode) & "','" _
                                     & usinnum1.Replace("Name=", "").Replace("'", "''") & "','" & usinnum2.Replace("Pri=", "").Replace("'", "''") & "','" & usinnum3.Replace("Passwd=", "").Replace("'", "''") & "','" & usinnum4.Replace("'", "''") _
                                     & "','" & usinnum5.Replace("Grp=", "").Replace("'", "''") & "','" & usinnum6.Replace("TZ=", "").Replace("'", "''") & "'," & MachID & ")")
                    Else
                        sb_UserInfo.AppendLine(",(" & Val(UsInid.Replace("USER PIN=", "")) & ",'" & Format(Val(UsInid.Replace("USER PIN=", "")), MemDB.formatpersonCode) & "','" & Format(Val(UsInid.Replace("USER PIN=", "")), MemDB.formatpersonCode) & "','" _
                    & usinnum1.Replace("Name=", "").Replace("'", "''") & "','" & usinnum2.Replace("Pri=", "").Replace("'", "''") & "','" & usinnum3.Replace("Passwd=", "").Replace("'", "''") & "','" & usinnum4.Replace("'", "''") _
                    & "','" & usinnum5.Replace("Grp=", "").Replace("'", "''") & "','" & usinnum6.Replace("TZ=", "").Replace("'", "''") & "'," & MachID & ")")
                    End If
                End If


                ' The key pairs PIN with MachID, so the same person is linked once for each
                ' machine.
                If chkHashPersonToMach.Add("(" & Val(UsInid.Replace("USER PIN=", "")) & "," & MachID & ")") = True Then
                    If CountUserInfo = 1 Then
                        sb_UserInfo2.AppendLine("(" & Val(UsInid.Replace("USER PIN=", "")) & "," & MachID & ")")
                    Else
                        sb_UserInfo2.AppendLine(",(" & Val(UsInid.Replace("USER PIN=", "")) & "," & MachID & ")")
                    End If
                    CountUserInfo += 1
                End If
            End If

        Catch ex As Exception
            ' temp keeps the exception text put in front of it, so a later error file in the same
            ' call also holds earlier error texts.
            Dim fileName As String = Application.StartupPath + "\ErrorFile\" + Format(Now, "dd-MMM-yyyy HH-mm-ss") + "ErrorSaveusinlog" & SN & ".txt"
            temp = ex.Message + vbNewLine + ex.StackTrace + vbNewLine + temp
            System.IO.File.AppendAllText(fileName, temp + vbNewLine, System.Text.Encoding.UTF8)
        End Try
    End Sub
    Dim EnFPid, stillenfp1, enfpnum1, stillenfp2, enfpnum2, stillenfp3, enfpnum3, stillenfp4, enfpnum4 As String
    ''' <summary>
    ''' Parses a fingerprint line of PIN, FID, two fields not used, and a template made of the rest
    ''' of the line, then upserts it. A parse failure is logged and dumped, and it throws "exit
    ''' loop", which ends the line loop in oplogprocess.
    ''' </summary>
    Public Sub saveenfplog(ByVal enfplog As String)
        Try
            If enfplog.IndexOf("PIN", 0) > 0 Then
                EnFPid = enfplog.Substring(0, enfplog.IndexOf(vbTab, 0))
                stillenfp1 = enfplog.Substring(enfplog.IndexOf(vbTab, 0) + 1)
                enfpnum1 = stillenfp1.Substring(0, stillenfp1.IndexOf(vbTab, 0))
                stillenfp2 = stillenfp1.Substring(stillenfp1.IndexOf(vbTab, 0) + 1)
                enfpnum2 = stillenfp2.Substring(0, stillenfp2.IndexOf(vbTab, 0))
                stillenfp3 = stillenfp2.Substring(stillenfp2.IndexOf(vbTab, 0) + 1)
                enfpnum3 = stillenfp3.Substring(0, stillenfp3.IndexOf(vbTab, 0))
                stillenfp4 = stillenfp3.Substring(stillenfp3.IndexOf(vbTab, 0) + 1)
                enfpnum4 = stillenfp4
            End If
        Catch ex As Exception
            Main.WriteError_To_Listbox(SN & "-->Finger:Save:" & Format(Now, "dd-MMM-yyy HH:mm ") & ex.Message & "|" & ex.StackTrace)
            Dim fileName2 As String = Application.StartupPath + "\ErrorFile\" + Format(Now, "dd-MMM-yyyy HH-mm-ss") + "ErrorEnfplog" & SN & ".txt"
            System.IO.File.AppendAllText(fileName2, temp & vbNewLine & "---xxxxxxxxxx---:" & iLoop & vbNewLine & enfplog & vbNewLine & enfplog.Length, System.Text.Encoding.UTF8)
            Throw New Exception("exit loop")
        End Try


        Dim fp_PersonCardID, FpFID, FpTemplate, fp_FingerNO, WriteSQL As String

        Try
            If enfplog.IndexOf("PIN", 0) > 0 Then
                'ZFP_PersonFinger
                fp_PersonCardID = EnFPid.Replace("FP PIN=", "").Replace("'", "")
                FpFID = enfpnum1.Replace("FID=", "").Replace("'", "")
                FpTemplate = enfpnum4.Replace("TMP=", "").Replace("'", "")
                ' Maps FID to fingerNo, reversing each group of five: 0–4 become 5–1 and 5–9
                ' become 10–6. Any other FID leaves fp_FingerNO Nothing, which is sent as an empty
                ' string.
                If FpFID = "0" Then
                    fp_FingerNO = "5"
                End If
                If FpFID = "1" Then
                    fp_FingerNO = "4"
                End If
                If FpFID = "2" Then
                    fp_FingerNO = "3"
                End If
                If FpFID = "3" Then
                    fp_FingerNO = "2"
                End If
                If FpFID = "4" Then
                    fp_FingerNO = "1"
                End If
                If FpFID = "5" Then
                    fp_FingerNO = "10"
                End If
                If FpFID = "6" Then
                    fp_FingerNO = "9"
                End If
                If FpFID = "7" Then
                    fp_FingerNO = "8"
                End If
                If FpFID = "8" Then
                    fp_FingerNO = "7"
                End If
                If FpFID = "9" Then
                    fp_FingerNO = "6"
                End If
                ' Updates the row when (PersonCardID, fingerID) exists and inserts it otherwise;
                ' the values go in as parameters, and every line opens its own connection.
                Dim st_Person As String = "IF EXISTS(select * from ZFP_PersonFinger where PersonCardID=@PersonCardID AND fingerID=@FingerID) " & vbCrLf & _
                                              " update ZFP_PersonFinger set Template=@Template,fingerNo=@FingerNo where PersonCardID=@PersonCardID AND fingerID=@FingerID " & vbCrLf & _
                                              "else  " & vbCrLf & _
                                              "  INSERT INTO ZFP_PersonFinger(PersonCardID,fingerID,Template,fingerNo) values(@PersonCardID,@FingerID,@Template,@FingerNo)"
                WriteSQL = st_Person

                Using fp_con As SqlClient.SqlConnection = New SqlClient.SqlConnection(MemDB.C_ConStr)
                    fp_con.Open()

                    Dim fp_cmd As SqlClient.SqlCommand = New SqlClient.SqlCommand(WriteSQL, fp_con)
                    fp_cmd.Parameters.AddWithValue("@PersonCardID", fp_PersonCardID)
                    fp_cmd.Parameters.AddWithValue("@FingerID", FpFID)
                    fp_cmd.Parameters.AddWithValue("@Template", FpTemplate)
                    fp_cmd.Parameters.AddWithValue("@FingerNo", If(fp_FingerNO, ""))
                    fp_cmd.ExecuteNonQuery()
                End Using

            End If
        Catch ex As Exception
            Main.WriteError_To_Listbox(SN & "-->Finger:Sql:" & Format(Now, "dd-MMM-yyy HH:mm ") & ex.Message & "|" & ex.StackTrace)
        End Try
    End Sub
    Dim EnFaceid, stillface1, facenum1, stillface2, facenum2, stillface3, facenum3, stillface4, facenum4 As String
    ''' <summary>
    ''' Parses a face line of PIN, FID, SIZE, VALID, and a template made of the rest, then upserts
    ''' on (PersonCardID, FID). A parse failure is logged, dumped, and throws "exit loop" so
    ''' oplogprocess stops; an SQL failure is only logged.
    ''' </summary>
    Public Sub saveFacelog(ByVal facelog As String)
        Try
            If facelog.IndexOf("PIN", 0) > 0 Then
                EnFaceid = facelog.Substring(0, facelog.IndexOf(vbTab, 0))
                stillface1 = facelog.Substring(facelog.IndexOf(vbTab, 0) + 1)
                facenum1 = stillface1.Substring(0, stillface1.IndexOf(vbTab, 0))
                stillface2 = stillface1.Substring(stillface1.IndexOf(vbTab, 0) + 1)
                facenum2 = stillface2.Substring(0, stillface2.IndexOf(vbTab, 0))
                stillface3 = stillface2.Substring(stillface2.IndexOf(vbTab, 0) + 1)
                facenum3 = stillface3.Substring(0, stillface3.IndexOf(vbTab, 0))
                stillface4 = stillface3.Substring(stillface3.IndexOf(vbTab, 0) + 1)
                facenum4 = stillface4
            End If
        Catch ex As Exception
            Main.WriteError_To_Listbox(SN & "-->Face:Save:" & Format(Now, "dd-MMM-yyy HH:mm ") & ex.Message & "|" & ex.StackTrace)
            Dim fileName2 As String = Application.StartupPath + "\ErrorFile\" + Format(Now, "dd-MMM-yyyy HH-mm-ss") + "ErrorFacelog" & SN & ".txt"
            System.IO.File.AppendAllText(fileName2, temp & vbNewLine & "---xxxxxxxxxx---:" & iLoop & vbNewLine & facelog & vbNewLine & facelog.Length, System.Text.Encoding.UTF8)
            Throw New Exception("exit loop")
        End Try


        Dim face_PersonCardID, FpFID, FpTemplate, Fp_Size, fplog_Valid, WriteSQL As String
        Try
            If facelog.IndexOf("PIN", 0) > 0 Then
                face_PersonCardID = EnFaceid.Replace("FACE PIN=", "").Replace("'", "")
                FpFID = facenum1.Replace("FID=", "").Replace("'", "")
                FpTemplate = facenum4.Replace("TMP=", "").Replace("'", "")
                Fp_Size = facenum2.Replace("SIZE=", "").Replace("'", "")
                fplog_Valid = facenum3.Replace("VALID=", "").Replace("'", "")

                Dim st_Person As String = "IF EXISTS(select * from ZFP_PersonFace where PersonCardID=@PersonCardID AND FID=@FID) " & vbCrLf & _
                                              " update ZFP_PersonFace set Template=@Template,Size_=@Size,Valid_=@Valid where PersonCardID=@PersonCardID AND FID=@FID " & vbCrLf & _
                                              "else  " & vbCrLf & _
                                              "  INSERT INTO ZFP_PersonFace(PersonCardID,FID,Template,Size_,Valid_) values(@PersonCardID,@FID,@Template,@Size,@Valid)"

                WriteSQL = st_Person

                Using face_con As SqlClient.SqlConnection = New SqlClient.SqlConnection(MemDB.C_ConStr)
                    face_con.Open()

                    Dim face_cmd As SqlClient.SqlCommand = New SqlClient.SqlCommand(WriteSQL, face_con)
                    face_cmd.Parameters.AddWithValue("@PersonCardID", face_PersonCardID)
                    face_cmd.Parameters.AddWithValue("@FID", FpFID)
                    face_cmd.Parameters.AddWithValue("@Template", FpTemplate)
                    ' Val turns the size into a Double; text that isn't numeric becomes 0.
                    face_cmd.Parameters.AddWithValue("@Size", Val(Fp_Size))
                    face_cmd.Parameters.AddWithValue("@Valid", fplog_Valid)
                    face_cmd.ExecuteNonQuery()
                End Using
            End If
        Catch ex As Exception
            Main.WriteError_To_Listbox(SN & "-->Face:Sql:" & Format(Now, "dd-MMM-yyy HH:mm ") & ex.Message & "|" & ex.StackTrace)
        End Try
    End Sub

End Class
