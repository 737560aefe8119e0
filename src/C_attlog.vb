''' <summary>
''' Turns a device's attendance push into database rows. attlog_Process skips the header up to the
''' first blank line, resets the row builders and the counter, and hands the body to attlogprocess,
''' which passes each nonblank line to saveattlog. saveattlog splits the tab-separated fields, maps
''' the status code by MemDB.Ck_Case, drops repeats through checkList, and appends a VALUES tuple to
''' sb, plus one to sbAll when Ck_Case is 23. attlog_Process then sends each builder as one
''' set-based INSERT that skips rows already stored. Parse problems are logged through Main and
''' dumped with the raw buffer into files under ErrorFile.
''' </summary>
Public Class C_attlog
    Private TmpNameSQL As String
    Private dr As DataRow
    Public SN As String
    Public MachID As String
    Public MachName As String
    ''' <summary>
    ''' Hold comma-joined VALUES tuples for ZFP_TimeInOut and ZFP_TimeAll. Both are rebuilt on each
    ''' attlog_Process call.
    ''' </summary>
    Dim sb As Text.StringBuilder
    Dim sbAll As Text.StringBuilder
    ''' <summary>
    ''' Running row number within one push. Repeated lines also advance it, but lines dropped at the
    ''' number check do not.
    ''' </summary>
    Dim CountAtLog As Integer
    Dim Main As Mainserver
    Dim MemDB As C_DataBase

    ''' <summary>
    ''' The whole raw buffer, kept so that error files can include it.
    ''' </summary>
    Dim temp As String
    ''' <summary>
    ''' Counts the lines seen in the current attlogprocess run. It is written into error files to
    ''' show how far parsing got.
    ''' </summary>
    Dim iLoop As Integer = 0

    Public Sub New(ByVal xMain As Mainserver, ByVal xMemDB As C_DataBase)
        Main = xMain
        MemDB = xMemDB
    End Sub
    ''' <summary>
    ''' Returns False when the header can't be split off or when either insert fails. Otherwise it
    ''' returns True, including when nothing was inserted.
    ''' </summary>
    Public Function attlog_Process(ByVal sBuffer As String) As Boolean
        Dim ck As Boolean = True
        temp = sBuffer
        Dim sp As Integer
        Dim tmpStr As String
        Try
            ' sp + 4 steps over the CR LF CR LF pair, so the body starts on the line after the
            ' blank line.
            sp = sBuffer.IndexOf(vbNewLine & vbNewLine, 1)
            tmpStr = sBuffer.Substring(sp + 4)
        Catch ex As Exception
            ck = False
            Main.WriteError_To_Listbox("attlog:IN:" & Format(Now, "dd-MMM-yyy HH:mm ") & ex.Message & "|" & ex.StackTrace)
            GoTo End_Func
        End Try
        ' Rows are numbered from 1 per push. The first row added is written without a leading
        ' comma, and the number becomes ID_TimeInout, which orders the insert.
        CountAtLog = 1
        sb = New Text.StringBuilder
        sbAll = New Text.StringBuilder
        attlogprocess(tmpStr)

        ' An empty builder means every line was skipped or repeated, so no statement is sent.
        If sb.ToString.Length = 0 Then
        Else


            Dim tmpdbsaves As String = ""
            ' The NOT EXISTS test on card, time and machine skips rows already stored, so a device
            ' resending the same punches adds nothing. ID_TimeInout exists only in the VALUES
            ' list, to order the insert.
            Try
                'use
                tmpdbsaves = "INSERT into ZFP_TimeInOut(PersonCardID,MachID,TimeInout,InOutMode,VerifyMode,WorkCode) " & _
                                              " SELECT  PersonCardID,MachID,TimeInout,InOutMode,VerifyMode,WorkCode FROM " & _
                                               " ( select * from (values " & sb.ToString & ") as em (PersonCardID,MachID,TimeInout,ID_TimeInout,InOutMode,VerifyMode,WorkCode )) as b " & _
                                               "WHERE not exists (select * from ZFP_TimeInOut where ZFP_TimeInOut.PersonCardID=b.PersonCardID and  ZFP_TimeInOut.TimeInout=b.TimeInout and  ZFP_TimeInOut.MachID=b.MachID ) order by b.ID_TimeInout"
                ' Each insert opens its own connection, and a failure in the first does not stop
                ' the second. The failed SQL text is logged with the error.
                Using coninsert As New System.Data.SqlClient.SqlConnection(MemDB.C_ConStr)
                    coninsert.Open()
                    Dim cominsert As New SqlClient.SqlCommand(tmpdbsaves, coninsert)


                    cominsert.ExecuteNonQuery()

                End Using

            Catch ex As Exception
                ck = False
                Main.WriteError_To_Listbox("attlog:SQL:" & Format(Now, "dd-MMM-yyy HH:mm ") & ex.Message & "|" & ex.StackTrace & vbNewLine & SN & "-->" & tmpdbsaves)
            End Try
        End If

        ' Filled only when Ck_Case is 23. Existing rows are matched on serial, second-precision
        ' time and card.
        If sbAll.ToString.Length = 0 Then
        Else


            Dim tmpdbsaves As String = ""
            Try
                'use
                tmpdbsaves = "INSERT into ZFP_TimeAll(SN,DateI,PersonCardID,InOutMode,VerifyMode)" & _
                                              " SELECT SN,DateI,PersonCardID,InOutMode,VerifyMode FROM " & _
                                               " ( select * from (values " & sbAll.ToString & ") as em (SN,DateI,PersonCardID,InOutMode,VerifyMode)) as b " & _
                                               "WHERE not exists (select * from ZFP_TimeAll where ZFP_TimeAll.PersonCardID=b.PersonCardID and  ZFP_TimeAll.DateI=b.DateI and ZFP_TimeAll.SN=b.SN ) "
                Using coninsert As New System.Data.SqlClient.SqlConnection(MemDB.C_ConStr)
                    coninsert.Open()
                    Dim cominsert As New SqlClient.SqlCommand(tmpdbsaves, coninsert)


                    cominsert.ExecuteNonQuery()

                End Using

            Catch ex As Exception
                ck = False
                Main.WriteError_To_Listbox("attlog:SQL:" & Format(Now, "dd-MMM-yyy HH:mm ") & ex.Message & "|" & ex.StackTrace & vbNewLine & SN & "-->" & tmpdbsaves)
            End Try
        End If

End_Func:
        Return ck


    End Function

    ''' <summary>
    ''' Splitting on LF leaves any CR at the end of each line, and lines that are blank after Trim
    ''' are skipped. When saveattlog throws, the Catch writes the error and the raw buffer to a file
    ''' and the remaining lines are dropped, while tuples already in the builders are still inserted
    ''' by attlog_Process.
    ''' </summary>
    Public Sub attlogprocess(ByVal sBuffer As String)
        iLoop = 0
        Try
            For Each attlog In sBuffer.Split(vbLf)
                iLoop += 1

                ' Past 1000 lines, the raw buffer goes to a file and the rest of the body is
                ' skipped. Tuples from the first 1000 lines stay in the builders.
                If iLoop > 1000 Then

                    Main.WriteError_To_Listbox(SN & "-->" & Format(Now, "dd-MMM-yyy HH:mm ") & " Time Log Loop Error ")
                    Dim FileName As String
                    FileName = Application.StartupPath & "\ErrorFile\" & Format(Now, "dd-MMM-yyyy HH-mm-ss") & "ErrorTimeLogOverLoop" & FileNamePart(SN) & ".txt"
                    IO.File.AppendAllText(FileName, temp & vbCrLf, System.Text.Encoding.UTF8)
                    Exit Sub
                End If

                If attlog.Trim = "" Then
                Else
                    saveattlog(attlog)
                End If
            Next
        Catch ex As Exception
            Dim FileName As String
            FileName = Application.StartupPath & "\ErrorFile\" & Format(Now, "dd-MMM-yyyy HH-mm-ss") & "Errorattlogprocess" & FileNamePart(SN) & ".txt"
            temp = ex.Message & vbNewLine & ex.StackTrace & vbNewLine & temp
            IO.File.AppendAllText(FileName, temp & vbCrLf, System.Text.Encoding.UTF8)
        End Try

    End Sub

    ''' <summary>
    ''' Dedup keys kept for the life of the instance. attlog_Process does not clear them, so a key
    ''' seen in an earlier push on this instance is also skipped.
    ''' </summary>
    Dim checkList As New List(Of String)
    Dim checkListAll As New List(Of String)
    ''' <summary>
    ''' Per-line parse results, held as fields and overwritten by each saveattlog call.
    ''' </summary>
    Dim EnrollNumber As String
    Dim still1 As String
    Dim atttime As String
    Dim still2 As String
    Dim status As String
    Dim still3 As String
    Dim verifymode As String
    Dim workcode As String
    Dim still4 As String
    Dim still5 As String
    Dim deviceid As String

    ''' <summary>
    ''' Replaces each character not allowed in file names with an underscore, so the serial A/B
    ''' yields A_B. Nothing yields an empty string.
    ''' </summary>
    Private Shared Function FileNamePart(ByVal value As String) As String
        If value Is Nothing Then Return ""
        For Each c As Char In IO.Path.GetInvalidFileNameChars()
            value = value.Replace(c, "_"c)
        Next
        Return value
    End Function

    ''' <summary>
    ''' True only for a nonempty run of ASCII digits, so -1, 1.5 and an empty string all fail. These
    ''' values go into the SQL unquoted.
    ''' </summary>
    Private Shared Function IsPlainNumber(ByVal value As String) As Boolean
        If value = "" Then Return False
        For Each c As Char In value
            If c < "0"c Or c > "9"c Then Return False
        Next
        Return True
    End Function

    Public Sub saveattlog(ByVal attlog As String)
        Try

            ' Fields are split at tabs searched from index 1: enroll number, time and status, then
            ' verify mode, work code and the rest as device id. A line with fewer than three tabs
            ' fails here and reaches the outer Catch, which ends the whole push.
            EnrollNumber = attlog.Substring(0, attlog.IndexOf(vbTab, 1))
            still1 = attlog.Substring(attlog.IndexOf(vbTab, 1) + 1)
            atttime = still1.Substring(0, still1.IndexOf(vbTab, 1))
            still2 = still1.Substring(still1.IndexOf(vbTab, 1) + 1)
            status = still2.Substring(0, still2.IndexOf(vbTab, 1))
            still3 = still2.Substring(still2.IndexOf(vbTab, 1) + 1)
            verifymode = ""
            workcode = ""
            still4 = ""
            still5 = ""
            deviceid = ""
            ' With four fields, such as 5<TAB>T<TAB>0<TAB>1, IndexOf returns -1, Substring throws,
            ' and verifymode becomes 1 with workcode 0. With exactly five fields, verifymode
            ' becomes the rest of the line including its tab, which fails the number check below.
            Try
                verifymode = still3.Substring(0, still3.IndexOf(vbTab, 1))
                still4 = still3.Substring(still3.IndexOf(vbTab, 1) + 1)
                workcode = still4.Substring(0, still4.IndexOf(vbTab, 1))
                still5 = still4.Substring(still4.IndexOf(vbTab, 1) + 1)
                deviceid = still5
            Catch ex As Exception
                verifymode = still3
                workcode = "0"
                deviceid = "---"
            End Try

            ' Lines whose enroll number or verify mode is not a plain number are dropped without a
            ' log entry.
            If Not IsPlainNumber(EnrollNumber.Trim) Or Not IsPlainNumber(verifymode.Trim) Then
                Exit Sub
            End If
            workcode = workcode.Replace("'", "''")

            ' Ck_Case 4 keeps the raw status. Case 9 maps 0 to 3 onto 01 to 04. Any other case
            ' maps 1 to O and 0 to I, keeps 252 and 255, and turns everything else into -.
            If MemDB.Ck_Case = 4 Then
                'V2006_V.1.37
            ElseIf MemDB.Ck_Case = 9 Then
                Select Case status
                    Case "0"
                        status = "01"
                    Case "1"
                        status = "02"
                    Case "2"
                        status = "03"
                    Case "3"
                        status = "04"
                    Case Else
                        status = "-"
                End Select
            Else
                Select Case status
                    Case "1"
                        status = "O"
                    Case "0"
                        status = "I"
                    Case "252", "255"
                    Case Else
                        status = "-"
                End Select
            End If
            status = status.Replace("'", "''")


            ' An unparsable time throws and ends the push through the outer Catch.
            Dim atttimedate As Date = Date.Parse(atttime, cien)

            Dim checktxt As String

            ' Ck_Case 13 and 18 keep seconds. Otherwise seconds are zeroed, so punches at 08:15:12
            ' and 08:15:48 by one person share a key and only the first is kept.
            Select Case MemDB.Ck_Case
                Case 13, 18
                    checktxt = EnrollNumber & "-" & atttimedate.ToString("yyyy-MM-dd HH:mm:ss", cien)
                Case Else
                    checktxt = EnrollNumber & "-" & atttimedate.ToString("yyyy-MM-dd HH:mm:00", cien)
            End Select


            ' A repeat skips the ZFP_TimeInOut tuple but still goes through the case 23 step, the
            ' notification and the counter.
            If checkList.Contains(checktxt) Then
                GoTo checkcase23
            Else
                checkList.Add(checktxt)
            End If
            ' The first tuple has no leading comma, and AppendLine puts each later one on its own
            ' line.
            If sb.Length = 0 Then
                'in
                Select Case MemDB.Ck_Case
                    Case 13, 18
                        ' The columns follow the VALUES alias list: card and machine unquoted,
                        ' quoted time, the row number, quoted status, verify mode unquoted, and
                        ' the trimmed work code quoted.
                        sb.AppendLine("(" & EnrollNumber & "," & MachID & ",'" & atttimedate.ToString("yyyy-MM-dd HH:mm:ss", cien) & "'," & CountAtLog & ",'" & status & "'," & verifymode & ",'" & workcode.Trim & "')")
                    Case Else
                        sb.AppendLine("(" & EnrollNumber & "," & MachID & ",'" & atttimedate.ToString("yyyy-MM-dd HH:mm:00", cien) & "'," & CountAtLog & ",'" & status & "'," & verifymode & ",'" & workcode.Trim & "')")
                End Select

            Else
                'in
                Select Case MemDB.Ck_Case
                    Case 13, 18
                        sb.AppendLine("," & "(" & EnrollNumber & "," & MachID & ",'" & atttimedate.ToString("yyyy-MM-dd HH:mm:ss", cien) & "'," & CountAtLog & ",'" & status & "'," & verifymode & ",'" & workcode.Trim & "')")
                    Case Else
                        sb.AppendLine("," & "(" & EnrollNumber & "," & MachID & ",'" & atttimedate.ToString("yyyy-MM-dd HH:mm:00", cien) & "'," & CountAtLog & ",'" & status & "'," & verifymode & ",'" & workcode.Trim & "')")
                End Select

            End If
checkcase23:
            ' Case 23 also records every punch at second precision in sbAll, with its own dedup
            ' list.
            If MemDB.Ck_Case = 23 Then
                Dim checktxtAll As String

                checktxtAll = EnrollNumber & "-" & atttimedate.ToString("yyyy-MM-dd HH:mm:ss", cien)

                If checkListAll.Contains(checktxtAll) Then
                    GoTo checkLineNotify
                Else
                    checkListAll.Add(checktxtAll)
                End If

                If sbAll.ToString.Length = 0 Then
                    ' Quotes in SN are doubled because it goes into a string literal.
                    sbAll.AppendLine("('" & Replace(SN, "'", "''") & "','" & atttimedate.ToString("yyyy-MM-dd HH:mm:ss", cien) & "'," & EnrollNumber & ",'" & status & "'," & verifymode & ")")
                Else
                    sbAll.AppendLine("," & "('" & Replace(SN, "'", "''") & "','" & atttimedate.ToString("yyyy-MM-dd HH:mm:ss", cien) & "'," & EnrollNumber & ",'" & status & "'," & verifymode & ")")
                End If
            End If
checkLineNotify:
            ' Runs for every parsed line, repeats included.
            If MemDB.Ck_LineNotify = True Then
                MemDB.Service_LineNotify.MapPerson_LineUID(EnrollNumber, atttimedate, MemDB.formatpersonCode, Main, MachName)
            End If

            CountAtLog += 1

        Catch ex As Exception
            ' Logs the error and dumps the raw buffer, the line count, the failing line and its
            ' length. It then throws so that attlogprocess stops reading further lines.
            Main.WriteError_To_Listbox(SN & "-->attlog:Savelog:" & Format(Now, "dd-MMM-yyy HH:mm ") & ex.Message & "|" & ex.StackTrace)
            Dim FileName As String
            FileName = Application.StartupPath & "\ErrorFile\" & Format(Now, "dd-MMM-yyyy HH-mm-ss") & "ErrorAttLog" & FileNamePart(SN) & ".txt"
            IO.File.AppendAllText(FileName, temp & vbNewLine & "---xxxxxxxxxx---:" & iLoop & vbNewLine & attlog & vbNewLine & attlog.Length, System.Text.Encoding.UTF8)

            Throw New System.Exception("exit loop")
        End Try
    End Sub

End Class
