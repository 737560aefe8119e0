' Records a device's replies to queued commands, and the device information it reports, in SQL
' Server. Devicecmd_Process strips the HTTP header and resets the shared builders and counter.
' Devprocess then feeds each body line to saveDevice, which appends one numeric tuple per reply to
' sb. Those tuples become an inline VALUES table joined to ZFP_CommanManchine to stamp each
' command's finish time and return code. A line with INFO past its start hands the rest of the
' body to UpdateInfo, which writes key=value pairs into the device's ZFM_Machine row, and a
' CLEAR_PHOTO reply queues a REBOOT command.
Imports System.Data.SqlClient
Imports System.IO
Imports System.Text
Imports System.Math
Imports System.Windows.Forms

Public Class C_Devicecmd

    Dim TmpNameSQL As String
    Dim dr As DataRow
    Public SN As String
    Public MachID As String

    Dim sb As StringBuilder
    Dim sbCmd_ID As StringBuilder
    Dim sbMach As StringBuilder
    Dim CountAtLog As Integer

    Dim Main As Mainserver
    Dim MemDB As C_DataBase

    Dim temp As String
    Dim iLoop As Integer = 0
    Dim IDCMD As String
    Dim ReturnValue As String
    Dim CMD_type As String
    Dim tmp As String()

    Public Sub New(ByVal xMain As Mainserver, ByVal xMemDB As C_DataBase)
        Main = xMain
        MemDB = xMemDB
    End Sub

    Public Sub Devicecmd_Process(ByVal sBuffer As String)
        'this time the buffer arrives is the data from the plain http get data 
        ' first we have to seperate the data from the get header

        temp = sBuffer

        Dim vPos As Integer
        Dim vRecvData As String


        Try
            ' Same header split as C_BioData.Biolog: the body starts four characters after the
            ' first CR LF CR LF found from index 1.
            vPos = sBuffer.IndexOf(vbCrLf & vbCrLf, 1) 'mencari posisi Dua line kosong di header region
            vRecvData = sBuffer.Substring(vPos + 4) ' vPos adalah final of header seperti diatas tadi
        Catch ex As Exception
            Main.WriteError_To_Listbox(SN & "-->Device:IN:" & Format(Now, "dd-MMM-yyy HH:mm ") & ex.Message & "|" & ex.StackTrace)
            Exit Sub
        End Try

        ' Must be reset before Devprocess, because CountAtLog = 1 makes saveDevice write the first
        ' tuple without a leading comma.
        sb = New StringBuilder
        sbCmd_ID = New StringBuilder
        CountAtLog = 1


        Devprocess(vRecvData.Trim)

        ' When no tuple was collected, neither the UPDATE nor the reboot check runs.
        If sb.ToString.Length <> 0 Then
            Dim conSV As New SqlConnection(MemDB.C_ConStr)
            conSV.Open()


            Try
                ' Builds, for example, (values (15,0,3),(16,1,3)) as
                ' em(Cmd_ID,CmdReturn,CMD_type), then sets cmdovertime to server time and
                ' cmdreturn for each matching Cmd_ID; IDs with no row change nothing.
                Dim SaveStrSql As String = " update ZFP_CommanManchine set ZFP_CommanManchine.cmdovertime=getdate() ,ZFP_CommanManchine.cmdreturn=b.cmdreturn " _
                                     & "FROM ZFP_CommanManchine INNER JOIN  " _
                                     & " (  select * from " _
                                     & "(values " & sb.ToString & ") " _
                                     & " as em (Cmd_ID,CmdReturn,CMD_type) ) as b " _
                                     & " on ZFP_CommanManchine.Cmd_ID = b.Cmd_ID "

                Dim SqlSaveMsg As New SqlCommand(SaveStrSql, conSV)
                SqlSaveMsg.ExecuteNonQuery()
            Catch ex As Exception
                Main.WriteError_To_Listbox(SN & "-->Device:Sql:" & Format(Now, "dd-MMM-yyy HH:mm ") & ex.Message & "|" & ex.StackTrace)
            End Try

            ' Runs whether or not the update failed, since the Catch above swallows the error.
            conSV.Close()


            ' Checked only after replies were stored, and only when the marker is not at the very
            ' start of the trimmed body.
            If vRecvData.Trim.IndexOf("CLEAR_PHOTO") > 0 Or vRecvData.Trim.IndexOf("CLEAR PHOTO") > 0 Then
                RebootMach(vRecvData.Trim)
            End If

        End If
    End Sub

    ''' <summary>
    ''' Inserts a REBOOT row for this machine, committed now with user 0. If Val(MachID) matches no
    ''' ZFM_Machine row, nothing is inserted; any error is ignored.
    ''' </summary>
    Sub RebootMach(ByVal Devstr As String)

        Try

            cmdsqlStr = "INSERT INTO [ZFP_CommanManchine]" _
                               & "([MachID],[CmdContent],[CmdCommitTime],[User_id])  " _
                               & " select MachID,'REBOOT',GETDATE(),0 from ZFM_Machine with(nolock) where machid = " & Val(MachID & "")

            Using conSV As New SqlConnection(MemDB.C_ConStr)

                conSV.Open()

                Dim DevCmd As New SqlCommand(cmdsqlStr, conSV)

                DevCmd.ExecuteNonQuery()

            End Using

        Catch Exp As Exception


        End Try
    End Sub

    Sub Devprocess(ByVal sBuffer As String)
        iLoop = 0
        Try
            Dim a() As String = sBuffer.Split(vbLf)
            For Each line In a
                iLoop += 1
                ' The cap counts blank lines too; Exit Sub returns to Devicecmd_Process, which
                ' still saves the tuples collected so far.
                If iLoop > 500 Then
                    Main.WriteError_To_Listbox(SN & "-->" & Format(Now, "dd-MMM-yyy HH:mm ") & " Device Loop Error ")
                    Dim InfoSavefile As String = Application.StartupPath & "\ErrorFile\" & Format(Now, "dd-MMM-yyyy HH-mm-ss") & "ErrorDeviceOverLoop" & SN & ".txt"
                    File.AppendAllText(InfoSavefile, temp & vbCrLf, Encoding.UTF8)
                    Exit Sub
                End If
                If line.Trim = "" Then Continue For
                If line.Trim.Length <> 0 Then
                    saveDevice(line)
                End If

                'IF INFO
                If line.IndexOf("INFO") > 0 Then
                    Dim iPos As Integer
                    Dim INFODATA As String

                    iPos = sBuffer.IndexOf("INFO")
                    If iPos > 0 Then
                        INFODATA = sBuffer.Substring(iPos + 4)


                        UpdateInfo(INFODATA)
                        Return
                    End If
                End If

            Next
        Catch ex As Exception
            Dim DevSaveFile As String = Application.StartupPath & "\ErrorFile\" & Format(Now, "dd-MMM-yyyy HH-mm-ss") & "ErrorDevprocess" & SN & ".txt"
            temp = ex.Message & vbCrLf & ex.StackTrace & vbCrLf & temp
            File.AppendAllText(DevSaveFile, temp & vbCrLf, Encoding.UTF8)

        End Try
    End Sub

    Sub saveDevice(ByVal line As String)
        Try
            ' Expects ID=CM_ID<n>&Return=<n>&CMD=<n>; "ID=CM_ID15&Return=0&CMD=3" yields (15,0,3),
            ' and Val gives 0 for text that is not numeric.
            tmp = line.Split("&")

            ' A line with fewer than three parts throws before CountAtLog grows, so the next good
            ' line still becomes the first tuple.
            If CountAtLog = 1 Then
                sb.AppendLine("(" & Val(tmp(0).Replace("ID=CM_ID", "") & "") & "," &
                              Val(tmp(1).Replace("Return=", "") & "") & "," &
                              Val(tmp(2).Replace("CMD=", "") & "") & ")")
                sbCmd_ID.AppendLine("(" & Val(tmp(0).Replace("ID=CM_ID", "") & "") & ")")
            Else
                sb.AppendLine(",(" & Val(tmp(0).Replace("ID=CM_ID", "") & "") & "," &
                              Val(tmp(1).Replace("Return=", "") & "") & "," &
                              Val(tmp(2).Replace("CMD=", "") & "") & ")")
                sbCmd_ID.AppendLine(",(" & Val(tmp(0).Replace("ID=CM_ID", "") & "") & ")")
            End If

            CountAtLog += 1
        Catch ex As Exception
            Main.WriteError_To_Listbox(SN & "-->Device:Save:" & Format(Now, "dd-MMM-yyy HH:mm ") & ex.Message & "|" & ex.StackTrace)
        End Try
    End Sub

    Sub UpdateInfo(ByVal Datainfo As String)
        Try
            ' Loads the ZFM_Machine row whose SN matches, overwrites the columns named by
            ' key=value lines, and lets SqlCommandBuilder write the change back.
            tmp = Datainfo.Split(vbLf)

            Dim ConSn As New SqlConnection(MemDB.C_ConStr)

            Dim CminfoU As New DataTable
            Dim daDevice As New SqlDataAdapter("select MachID,FWVersion,TransactionCount,FPCount ,UserCount ,MainTime,FlashSize,FreeFlashSize,Language,IPAddress,FaceCount,PvCount,MaxFingerCount,MaxFaceCount,MaxFvCount,MaxPvCount from ZFM_Machine Where SN=@SN", ConSn)
            daDevice.SelectCommand.Parameters.AddWithValue("@SN", SN & "")
            daDevice.Fill(CminfoU)
            ' Zero or several matching rows leave the table untouched.
            If CminfoU.Rows.Count <> 1 Then
                Exit Sub
            End If

            For Each line In tmp
                Try
                    line = line.Replace("~", "")
                Catch ex As Exception
                End Try
                ' "FWVersion=Ver 1" sets column FWVersion; only the text between the first and
                ' second = is used. A line naming no selected column, or lacking =, throws and is
                ' skipped.
                Dim fld() As String = line.Split("=")
                Try
                    CminfoU.Rows(0).Item(fld(0)) = fld(1)
                Catch exp As Exception

                End Try
            Next

            Dim comDevice As New SqlCommandBuilder(daDevice)
            ' Sends the UPDATE that the builder derived from the select for the row changed above.
            daDevice.Update(CminfoU)
        Catch ex As Exception
            Main.WriteError_To_Listbox(SN & "-->Info:Save:" & Format(Now, "dd-MMM-yyy HH:mm ") & ex.Message & "|" & ex.StackTrace)
            Dim InfoSavefile As String = Application.StartupPath & "\ErrorFile\" & Format(Now, "dd-MMM-yyyy HH-mm-ss") & "ErrorAttLog" & SN & ".txt"
            File.AppendAllText(InfoSavefile, temp & vbCrLf & "---xxxxxxxxxx---:" & iLoop & vbCrLf & Datainfo & vbCrLf & Datainfo.Length, Encoding.UTF8)
            ' Rethrown so Devprocess's handler also dumps the request to a file.
            Throw New Exception("exit loop")
        End Try
    End Sub


End Class
