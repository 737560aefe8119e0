''' <summary>
''' Builds the outgoing command text for one machine from its unsent rows in ZFP_CommanManchine,
''' then stamps each loaded row with a transmit time. MachID selects the rows. Each call resets
''' ckReStamp and may set CkClear_Stamp, and both are left in these public fields afterwards. Each
''' command becomes a line "C:CM_ID&lt;id&gt;:&lt;content&gt;" ending in LF.
''' </summary>
Public Class C_LoadComman
    Public MachID As String

    ''' <summary>
    ''' Set to True when one of the re-stamp type commands is loaded. This method never sets it back
    ''' to False.
    ''' </summary>
    Public CkClear_Stamp As Boolean = False '20121004   add for command NC
    Public ckReStamp As String
    ''' <summary>
    ''' Cap of 39,936 characters on the returned text, used by the size check in the read loop.
    ''' Example: with 39,000 characters built and a 1,000-character content, the total of 40,000
    ''' exceeds the cap and the loop stops.
    ''' </summary>
    Public MaxRetSize As Double = 32768 + 7168
    Dim Main As Mainserver
    Dim DBSERVER As C_DataBase

    Public Sub New(ByVal xMain As Mainserver, ByVal xDataBase As C_DataBase)
        Main = xMain
        DBSERVER = xDataBase
    End Sub


    Public Function LoadComman() As String
        Dim strSendCommand As String = ""
        Dim ckLoadcommand As Boolean = False
        Dim DBCMD As New connExecute(DBSERVER.C_ConStr)

        Dim myReader As IDataReader

        ' Holds the Cmd_ID of each loaded command in order, so the rows can be marked after the
        ' reader is closed. Its 251 slots cover the query's limit of 199 rows.
        Dim ICMD_Cmdid(250) As String
        Dim iLoadCmd As Integer = 0
        ckReStamp = ""
        Try
            DBCMD.Open()

            Dim readConnection As System.Data.SqlClient.SqlConnection = New System.Data.SqlClient.SqlConnection(DBSERVER.C_ConStr)
            readConnection.Open()
            ' Reads the rows whose CmdTransTime is still null for this machine, lowest Cmd_ID
            ' first, at most 199 per call.
            Dim readCommand As System.Data.SqlClient.SqlCommand = New System.Data.SqlClient.SqlCommand("select top 199 * from ZFP_CommanManchine with(nolock) Where CmdTransTime is null and MachID=@MachID Order by Cmd_ID", readConnection)
            readCommand.Parameters.AddWithValue("@MachID", MachID)
            myReader = readCommand.ExecuteReader(CommandBehavior.CloseConnection)
            Do While myReader.Read = True
                ' A command that would pass the cap stays unsent for the next call. If the first
                ' one is too large, it goes alone.
                If iLoadCmd > 0 AndAlso Len(strSendCommand) + Len(myReader("CmdContent")) > MaxRetSize Then
                    Exit Do
                End If
                ' These five contents go out as CHECK instead of their own text. The original
                ' content is kept in ckReStamp, and that command ends the batch below.
                If myReader("CmdContent") = "RETIMESTAMP" Or myReader("CmdContent") = "REPHOTO" Or myReader("CmdContent") = "REUSERINFO" Or myReader("CmdContent") = "RELOG" Or myReader("CmdContent") = "CHECK" Then
                    strSendCommand = strSendCommand & "C:CM_ID" & myReader("Cmd_ID") & ":CHECK" & vbLf
                    ckReStamp = myReader("CmdContent")
                Else
                    strSendCommand = strSendCommand & "C:CM_ID" & myReader("Cmd_ID") & ":" & myReader("CmdContent") & "" & vbLf
                End If
                ICMD_Cmdid(iLoadCmd) = myReader("Cmd_ID") & ""
                iLoadCmd = iLoadCmd + 1
                ckLoadcommand = True
                '20121004 add for NC   （CK ReStamp is check when find  clear）

                If ckReStamp <> "" Then
                    CkClear_Stamp = True
                    Exit Do
                End If


                ' A REBOOT command is the last one sent in its batch.
                If myReader("CmdContent") = "REBOOT" Then Exit Do
            Loop
            myReader.Close()

            If ckLoadcommand = True Then
                Dim ixx As Integer
                For ixx = 0 To iLoadCmd - 1
                    ' Rows are marked one at a time. A failed update is ignored, so that row keeps
                    ' a null CmdTransTime and is read again on the next call.
                    DBCMD.sqlStr = "update ZFP_CommanManchine set CmdTransTime = getdate()  Where Cmd_ID=" & ICMD_Cmdid(ixx)
                    DBCMD.cmdTxt()
                    Try
                        DBCMD.ExecuteNonQuery()
                    Catch ex As Exception

                    End Try
                Next

            End If


            DBCMD.Close()
        Catch ex As Exception
            ' Closing the reader closes readConnection too (CommandBehavior.CloseConnection).
            If myReader IsNot Nothing Then myReader.Close()
            DBCMD.Close()
            Main.WriteError_To_Listbox(MachID & "[MachID]-->LoadCommand:" & Format(Now, "dd-MMM-yyy HH:mm ") & ex.Message + "|" + ex.StackTrace)
        End Try


        Return strSendCommand
    End Function
End Class
