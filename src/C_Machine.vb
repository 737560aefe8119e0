''' <summary>
''' Keeps one record per attendance device, keyed by serial number, and keeps it in step with the
''' ZFM_Machine table. The shared Mem dictionary and HexEncrypt instance are created by the first
''' constructor call, so an instance must exist before ProcessCheckMachine is used. For a known
''' serial, ProcessCheckMachine returns the cached record and writes its log stamps back on a timer.
''' For an unknown serial it loads or creates the table row, checks SN_Code against the serial, and
''' caches the record only when that check passes. RETIMESTAMP queues a command row for a device in
''' ZFP_CommanManchine.
''' </summary>
Public Class C_Machine


    ''' <summary>
    ''' Shared by all instances and keyed by the raw serial. It holds only records that passed
    ''' validation, so a serial that fails is looked up in the database again on each call.
    ''' </summary>
    Private Shared Mem As Dictionary(Of String, C_Machine)
    Private Shared H_Lock_SN As HexEncrypt

    ''' <summary>
    ''' Starts at construction time and is reset by the timed writes in ProcessCheckMachine. The
    ''' minutes elapsed since this value decide which branch runs.
    ''' </summary>
    Public LastTime As Date = Date.Now
    Public MachID As String = ""
    Public SN_Code As String = ""
    ''' <summary>
    ''' The four stamp fields are read from and written back to the ZFM_Machine columns of the same
    ''' name as text. A null column is read as an empty string because of the &amp; ""
    ''' concatenation.
    ''' </summary>
    Public ATTLOGStamp As String = ""
    Public OPERLOGStamp As String = ""
    Public PHOTOStamp As String = ""
    Public USERINFOStamp As String = ""
    ''' <summary>
    ''' Set True once a reload after more than ten idle minutes has run, and back to False by a
    ''' write at one to ten minutes, so the reload happens once per long idle spell.
    ''' </summary>
    Public Check_Status As Boolean
    Public Comman_Check As String = ""
    Public ManchinName As String = ""
    Public TimeCheckInfo As Date
    Public TimeCheckInFo_Start As Boolean
    Public TimeCheckRETime As Date
    Public Ck_CountRelog As Integer = 0
    Public chkNewFW As Boolean = False
    Public IsValidate As Boolean = False
    ''' <summary>
    ''' When True the serial check runs. When False every serial is accepted.
    ''' </summary>
    Dim ck_CloseSN As Boolean = True
    ''' <summary>
    ''' Marks that a placeholder row was just inserted, so the next pass of the lookup loop writes
    ''' Last_Time and the stamps for it.
    ''' </summary>
    Dim ck_newMachine As Boolean

    Dim Main As Mainserver

    Public Sub New(ByVal xMain As Mainserver)
        Main = xMain
        If Mem Is Nothing Then
            Mem = New Dictionary(Of String, C_Machine)
            H_Lock_SN = New HexEncrypt
        End If
    End Sub
    ''' <summary>
    ''' The INSERT ... SELECT with NOT EXISTS adds a row only when no row for this MachID with that
    ''' content still has a null CmdTransTime, so repeated calls leave at most one pending command.
    ''' Any database error is discarded.
    ''' </summary>
    Public Sub RETIMESTAMP(ByVal MachID As Integer, ByVal DBSERVER As C_DataBase)

        Try
            Using connExeI As New connExecute(DBSERVER.C_ConStr)
                connExeI.Open()
                connExeI.cmdConnection()
                connExeI.sqlStr = " INSERT INTO ZFP_CommanManchine(MachID,CmdContent)  select " & MachID & ",'RETIMESTAMP' where not exists  (select * from ZFP_CommanManchine with(nolock) where MachID=" & MachID & " AND CmdContent='RETIMESTAMP' and CmdTransTime is null)"
                connExeI.cmdTxt()
                connExeI.ExecuteNonQuery()

            End Using
        Catch ex As Exception

        End Try

    End Sub
    Public Function ProcessCheckMachine(ByVal SN As String, ByVal DBSERVER As C_DataBase) As C_Machine

        ' Single quotes are doubled so the serial can sit inside SQL string literals. Mem itself
        ' is keyed by the unescaped SN.
        Dim SqlSN As String = Replace(SN, "'", "''")
        ' For a known serial, nothing touches the database unless enough time has passed, so
        ' frequent calls cost only a dictionary lookup.
        If Mem.ContainsKey(SN) Then
            Dim tmpMachine As C_Machine = Mem(SN)
            Try

                ' TotalMinutes is the whole elapsed span, so an idle time of 1 h 5 min counts as 65
                ' here.
                If Date.Now.Subtract(tmpMachine.LastTime).TotalMinutes >= 1 And Date.Now.Subtract(tmpMachine.LastTime).TotalMinutes <= 10 Then

                    ' Between 1 and 10 idle minutes, for example 5, the cached stamps are written
                    ' back and LastTime is reset, so the next write comes at least a minute later.
                    ' Below 1 minute nothing runs and LastTime is left alone.
                    Dim connExeI As New connExecute(DBSERVER.C_ConStr)
                    connExeI.Open()
                    connExeI.cmdConnection()
                    connExeI.sqlStr = " Update ZFM_Machine set Last_Time= getdate(),ATTLOGStamp='" & tmpMachine.ATTLOGStamp & "',OPERLOGStamp='" & tmpMachine.OPERLOGStamp & "',PHOTOStamp='" & tmpMachine.PHOTOStamp & "',USERINFOStamp='" & tmpMachine.USERINFOStamp & "'  Where SN ='" & SqlSN & "' "
                    connExeI.cmdTxt()
                    Try
                        connExeI.ExecuteNonQuery()
                    Catch ex As Exception

                    End Try
                    connExeI.Close()
                    tmpMachine.LastTime = Date.Now
                    ' The flag cleared here, and tested below, belongs to the instance the method
                    ' is called on, not to the cached record that is returned.
                    Check_Status = False

                ElseIf Date.Now.Subtract(tmpMachine.LastTime).TotalMinutes > 10 Then
                    ' Past 10 minutes, for example 12, the write and reload run only if the flag
                    ' is False. LastTime is reset either way, so the count starts again.
                    If Check_Status = False Then

                        Using connExeI As New connExecute(DBSERVER.C_ConStr)
                            connExeI.Open()
                            connExeI.cmdConnection()
                            connExeI.sqlStr = " Update ZFM_Machine set Last_Time= getdate(),ATTLOGStamp='" & tmpMachine.ATTLOGStamp & "',OPERLOGStamp='" & tmpMachine.OPERLOGStamp & "',PHOTOStamp='" & tmpMachine.PHOTOStamp & "',USERINFOStamp='" & tmpMachine.USERINFOStamp & "'  Where SN ='" & SqlSN & "' "
                            connExeI.cmdTxt()
                            Try
                                connExeI.ExecuteNonQuery()
                            Catch ex As Exception

                            End Try


                            ' Reading the row back makes the cached stamps match the table,
                            ' including after a failed update above.
                            Dim iMachine As System.Data.IDataReader = connExeI.ExecuteReader("select * from ZFM_Machine with(nolock) Where SN='" & SqlSN & "'", Nothing, CommandBehavior.Default)
                            Do While iMachine.Read
                                tmpMachine.ATTLOGStamp = iMachine("ATTLOGStamp") & ""
                                tmpMachine.OPERLOGStamp = iMachine("OPERLOGStamp") & ""
                                tmpMachine.PHOTOStamp = iMachine("PHOTOStamp") & ""
                                tmpMachine.USERINFOStamp = iMachine("USERINFOStamp") & ""
                            Loop
                        End Using
                        Check_Status = True
                    End If
                    tmpMachine.LastTime = Date.Now
                End If


            Catch ex As Exception
                Main.WriteError_To_Listbox(SN + "-->Manchine:Mem:" & Format(Now, "dd-MMM-yyy HH:mm ") & ex.Message & "|" & ex.StackTrace)
            End Try
            Return tmpMachine
        Else
            'Check SN in Sql
            Dim ck As Boolean = False
            ' For an unknown serial, this instance itself is filled from the row and becomes the
            ' cached record if it validates.
            Dim connExeI As New connExecute(DBSERVER.C_ConStr)
            Dim sb As New Text.StringBuilder
            Try

                connExeI.Open()

                ck_newMachine = False
                ' A first read that finds nothing inserts a placeholder row, with the serial as
                ' MachName and SN and empty SN_Code and stamps, sets ck_newMachine and reads
                ' again. Once a row is read the loop ends.
                Do While True
                    Dim iMachine As System.Data.IDataReader = connExeI.ExecuteReader("select * from ZFM_Machine Where SN='" & SqlSN & "'", Nothing, CommandBehavior.Default)
                    Do While iMachine.Read

                        ck = True
                        MachID = iMachine("MachID") & ""
                        SN_Code = iMachine("SN_Code") & ""
                        LastTime = Date.Now
                        ATTLOGStamp = iMachine("ATTLOGStamp") & ""
                        OPERLOGStamp = iMachine("OPERLOGStamp") & ""
                        PHOTOStamp = iMachine("PHOTOStamp") & ""
                        USERINFOStamp = iMachine("USERINFOStamp") & ""
                        ManchinName = Trim(iMachine("MachName") & "")
                        Check_Status = False

                        Try
                            ' Read in its own Try, so a null or missing column leaves chkNewFW at
                            ' its current value instead of ending the check.
                            chkNewFW = iMachine("chkNewFW")
                        Catch ex As Exception

                        End Try

                    Loop
                    iMachine.Close()

                    ' Only on the pass right after an insert, the fresh row gets Last_Time and the
                    ' stamps just read written back.
                    If ck = True And ck_newMachine = True Then
                        connExeI.sqlStr = " Update ZFM_Machine set Last_Time= getdate(),ATTLOGStamp='" & ATTLOGStamp & "' ,OPERLOGStamp='" & OPERLOGStamp & "',PHOTOStamp='" & PHOTOStamp & "',USERINFOStamp='" & USERINFOStamp & "'  Where SN ='" & SqlSN & "' "
                        connExeI.cmdTxt()
                        Try
                            connExeI.ExecuteNonQuery()
                        Catch ex As Exception

                        End Try
                    End If
                    If ck = True Then
                        Exit Do
                    End If
                    connExeI.sqlStr = " INSERT INTO ZFM_Machine(MachName,SN,SN_Code,Last_Time,ATTLOGStamp,OPERLOGStamp,PHOTOStamp,USERINFOStamp) VALUES('" & SqlSN & "','" & SqlSN & "','',getdate(),'','','','')"
                    connExeI.cmdTxt()
                    Try
                        connExeI.ExecuteNonQuery()
                    Catch ex As Exception
                        ' A failed insert ends the check here, logged below, rather than reading again.
                        Throw
                    End Try

                    MachID = ""
                    SN_Code = ""
                    ATTLOGStamp = ""
                    Check_Status = False
                    ck_newMachine = True
                Loop

                If ck_CloseSN = True Then
                    ' An empty SN_Code, which every newly inserted row has, fails validation.
                    If SN_Code = "" Then
                        'จัดทำ reg
                        IsValidate = False
                    Else
                        'decode Sn_code
                        Try
                            ' A 19-character serial drops its first three characters and turns
                            ' each 0 into 1 before the comparison with the decrypted SN_Code. For
                            ' example, ABC0123456789012345 gives 1123456789112345.
                            If SN.Length = 19 Then
                                Dim chkSN = SN.Substring(3).Replace("0", "1")
                                If chkSN = H_Lock_SN.Decrypt(SN_Code) Then
                                    IsValidate = True
                                Else
                                    IsValidate = False
                                End If

                            Else
                                ' Other lengths keep digits, turn every non-digit into 0, and then
                                ' turn every 0 into 1. So AB12C0 becomes 001200 and then 111211.
                                Dim tmpSN As String = ""
                                For Each vchar As Char In SN.ToCharArray
                                    If IsNumeric(vchar) Then
                                        If tmpSN = "" Then
                                            tmpSN = vchar
                                        Else
                                            tmpSN = tmpSN & vchar
                                        End If

                                    Else
                                        If tmpSN = "" Then
                                            tmpSN = vchar.ToString.Replace(vchar, "0")
                                        Else
                                            tmpSN = tmpSN & vchar.ToString.Replace(vchar, "0")
                                        End If

                                    End If
                                Next

                                If tmpSN.Replace("0", "1") = H_Lock_SN.Decrypt(SN_Code) Then
                                    IsValidate = True
                                Else
                                    IsValidate = False
                                End If

                            End If


                        Catch ex As Exception
                            ' A Decrypt failure counts as a failed check.
                            IsValidate = False
                        End Try


                    End If

                Else
                    IsValidate = True
                End If



                TimeCheckInfo = Now
                TimeCheckRETime = Now
                TimeCheckInFo_Start = False

                ' Only a validated record enters Mem, is logged as connected, and has its stamps
                ' written.
                If IsValidate Then
                    Mem.Add(SN, Me)
                    Main.WriteError_To_Listbox(Mem.Count & ":" & SN & ":" & ManchinName & "--> Connect : " & Format(Now, "dd-MMM-yyy HH:mm "))
                    connExeI.sqlStr = " Update ZFM_Machine set Last_Time= getdate(),ATTLOGStamp='" & ATTLOGStamp & "' ,OPERLOGStamp='" & OPERLOGStamp & "',PHOTOStamp='" & PHOTOStamp & "',USERINFOStamp='" & USERINFOStamp & "'  Where SN ='" & SqlSN & "' "

                    connExeI.cmdTxt()
                    Try
                        connExeI.ExecuteNonQuery()
                    Catch ex As Exception

                    End Try
                Else

                    ' An unvalidated device still has Last_Time updated, but its stamps are not
                    ' written.
                    connExeI.sqlStr = " Update ZFM_Machine set Last_Time= getdate()  Where SN ='" & SqlSN & "' "
                    connExeI.cmdTxt()
                    Try
                        connExeI.ExecuteNonQuery()
                    Catch ex As Exception

                    End Try

                End If


            Catch ex As Exception
                Main.WriteError_To_Listbox(SN & "-->Manchine:IN:" & Format(Now, "dd-MMM-yyy HH:mm ") & ex.Message & "|" & ex.StackTrace)

            End Try
            ' The connection is closed after the Try. Me is returned whether or not validation
            ' passed, and IsValidate tells the two cases apart.
            connExeI.Close()
            Return Me
        End If

    End Function

End Class
