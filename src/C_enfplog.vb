''' <summary>
''' Parses finger template records from an uploaded text buffer and upserts each one into
''' ZFP_PersonFinger. enfplog_Process keeps the raw buffer in temp and drops the header up to the
''' first blank line. enfplogprocess then splits the body into lines and passes each non-blank line
''' to saveenfplog. saveenfplog parses the tab-separated fields into class fields and then writes
''' them. A malformed record ends the whole batch, while a database error only skips that record.
''' </summary>
Public Class C_enfplog

    Dim TmpNameSQL As String
    Public SN As String
    Public MachID As String
    Dim Main As Mainserver
    Dim MemDB As C_DataBase
    ''' <summary>
    ''' Raw buffer from the last enfplog_Process call. Every error file this class writes includes
    ''' it, and the outer catch of enfplogprocess puts the exception text in front of it.
    ''' </summary>
    Private temp As String
    ''' <summary>
    ''' Entry counter for the current batch. It is reset at the start of enfplogprocess and written
    ''' into the parse error file to show which entry failed.
    ''' </summary>
    Dim iLoop As Integer = 0



    Public Sub New(ByVal xMain As Mainserver, ByVal xMemDB As C_DataBase)
        Main = xMain
        MemDB = xMemDB
    End Sub

    Public Sub enfplog_Process(ByVal sBuffer As String)
        temp = sBuffer 'copy sbufer fortest
        Dim i As Integer
        Dim sBuffer1 As String
        Try
            ' The body starts four characters past the first CR LF CR LF found from index 1, which
            ' skips the separator itself. If Substring fails, the error is logged and nothing is
            ' saved.
            i = sBuffer.IndexOf(vbCrLf + vbCrLf, 1)
            sBuffer1 = sBuffer.Substring(i + 4)
        Catch ex As Exception
            Main.WriteError_To_Listbox(SN & "-->Finger:IN:" & Format(Now, "dd-MMM-yyy HH:mm ") & ex.Message + "|" + ex.StackTrace)
            Return
        End Try
        enfplogprocess(sBuffer1)
    End Sub


    Public Sub enfplogprocess(ByVal sBuffer As String)
        iLoop = 0
        ' Each LF or CR LF separated line is one record. Blank lines are skipped, but they still
        ' count toward the five-line limit below.
        Dim result() As String = sBuffer.Replace(vbCrLf, vbLf).Split(vbLf)
        Try
            For Each record As String In result
                iLoop = iLoop + 1
                ' At most five entries are handled per upload. On the sixth, the whole raw buffer
                ' is written to an ErrorFingerOverLoop file and the rest is dropped. Example: four
                ' records, each ending in LF, split into five entries and stay within the limit.
                If iLoop > 5 Then
                    Main.WriteError_To_Listbox(SN & "-->" & Format(Now, "dd-MMM-yyy HH:mm ") & " Finger Loop Error ")
                    Dim ErrorFile = Application.StartupPath & "\ErrorFile\" & Format(Now, "dd-MMM-yyyy HH-mm-ss") & "ErrorFingerOverLoop" & SN & ".txt"
                    System.IO.File.AppendAllText(ErrorFile, temp & vbCrLf, System.Text.Encoding.UTF8)
                    Return
                End If
                If record.Trim = "" Then
                Else
                    saveenfplog(record)
                End If
            Next
        Catch ex As Exception
            ' Reached when saveenfplog rethrows after a malformed record, so later records in the
            ' upload are not saved. The ErrorFile folder must already exist, because AppendAllText
            ' creates the file but not its folder.
            Dim ErrorFile = Application.StartupPath & "\ErrorFile\" & Format(Now, "dd-MMM-yyyy HH-mm-ss") & "Errorenfplogprocess" & SN & ".txt"
            temp = ex.Message + vbCrLf + ex.StackTrace + vbCrLf + temp
            System.IO.File.AppendAllText(ErrorFile, temp & vbCrLf, System.Text.Encoding.UTF8)
        End Try
    End Sub
    Dim EnFPid As String
    Dim stillenfp1 As String
    Dim enfpnum1 As String
    Dim stillenfp2 As String
    Dim enfpnum2 As String
    Dim stillenfp3 As String
    Dim enfpnum3 As String
    Dim stillenfp4 As String
    Dim enfpnum4 As String
    ''' <summary>
    ''' Expects five tab-separated fields: FP PIN=, FID=, two further fields, then TMP=, which takes
    ''' everything after the fourth tab. The parse step stores them in the class fields above, and
    ''' the write step reads them from there.
    ''' </summary>
    Public Sub saveenfplog(ByVal enfplog As String)
        'FP PIN=1   FID=0  FID is finger number , 0=first finger  ,it has range ten finger .
        '
        'FP PIN=1	FID=0	VALID=1	TMP=/////8....
        'OK: 1
        Try

            ' Lines without PIN at index 1 or later, such as the OK reply line, are skipped
            ' without error.
            If enfplog.IndexOf("PIN", 0) > 0 Then

                ' With fewer than four tabs, IndexOf returns -1 and Substring throws. The catch
                ' below then logs the record and its length.
                EnFPid = enfplog.Substring(0, enfplog.IndexOf(vbTab, 0))
                stillenfp1 = enfplog.Substring(enfplog.IndexOf(vbTab, 0) + 1) 'escape first vbTab

                enfpnum1 = stillenfp1.Substring(0, stillenfp1.IndexOf(vbTab, 0))
                stillenfp2 = stillenfp1.Substring(stillenfp1.IndexOf(vbTab, 0) + 1)

                enfpnum2 = stillenfp2.Substring(0, stillenfp2.IndexOf(vbTab, 0))
                stillenfp3 = stillenfp2.Substring(stillenfp2.IndexOf(vbTab, 0) + 1)

                enfpnum3 = stillenfp3.Substring(0, stillenfp3.IndexOf(vbTab, 0))
                stillenfp4 = stillenfp3.Substring(stillenfp3.IndexOf(vbTab, 0) + 1)
                enfpnum4 = stillenfp4

            End If


        Catch ex As Exception
            Main.WriteError_To_Listbox(SN & "-->Finger:Save:" & Format(Now, "dd-MMM-yyy HH:mm ") & ex.Message + "|" + ex.StackTrace)
            Dim ErrorFile = Application.StartupPath & "\ErrorFile\" & Format(Now, "dd-MMM-yyyy HH-mm-ss") & "ErrorEnfplog" & SN & ".txt"
            System.IO.File.AppendAllText(ErrorFile, temp & vbCrLf & "---xxxxxxxxxx---:" & iLoop & vbCrLf & enfplog & vbCrLf & enfplog.Length, System.Text.Encoding.UTF8)
            Throw New Exception("exit loop")
        End Try

        Try

            If enfplog.IndexOf("PIN", 0) > 0 Then

                Dim id As String = EnFPid.Replace("FP PIN=", "").Replace("'", "")
                Dim fptmp As String = enfpnum4.Replace("TMP=", "").Replace("'", "")

                Dim finger As String = enfpnum1.Replace("FID=", "").Replace("'", "")
                Dim fingerNo As String = ""

                ' Maps FID 0 to 4 onto 5 down to 1, and FID 5 to 9 onto 10 down to 6. Example:
                ' FID=7 gives fingerNo 8. Any other FID leaves fingerNo empty, and the row is
                ' still written.
                If finger = "0" Then
                    fingerNo = "5"
                End If


                If finger = "1" Then
                    fingerNo = "4"
                End If


                If finger = "2" Then
                    fingerNo = "3"
                End If


                If finger = "3" Then
                    fingerNo = "2"
                End If


                If finger = "4" Then
                    fingerNo = "1"
                End If


                If finger = "5" Then
                    fingerNo = "10"
                End If


                If finger = "6" Then
                    fingerNo = "9"
                End If


                If finger = "7" Then
                    fingerNo = "8"
                End If


                If finger = "8" Then
                    fingerNo = "7"
                End If


                If finger = "9" Then
                    fingerNo = "6"
                End If
                ' Updates the row for this PersonCardID and fingerID if one exists and inserts it
                ' otherwise, so sending the same finger again replaces its template.
                Dim SQLFinger As String = "IF EXISTS(select * from ZFP_PersonFinger where PersonCardID=@PersonCardID AND fingerID=@fingerID) " & vbCrLf & _
                   " update ZFP_PersonFinger set Template=@Template,fingerNo=@fingerNo where PersonCardID=@PersonCardID AND fingerID=@fingerID " & vbCrLf & _
                   "else  " & vbCrLf & _
                   "  INSERT INTO ZFP_PersonFinger(PersonCardID,fingerID,Template,fingerNo) values(@PersonCardID,@fingerID,@Template,@fingerNo)"
                Using mySQLConnection As System.Data.SqlClient.SqlConnection = New System.Data.SqlClient.SqlConnection(MemDB.C_ConStr)
                    mySQLConnection.Open()
                    Dim myCommand As System.Data.SqlClient.SqlCommand = New System.Data.SqlClient.SqlCommand(SQLFinger, mySQLConnection)
                    myCommand.Parameters.AddWithValue("@PersonCardID", id)
                    myCommand.Parameters.AddWithValue("@fingerID", finger)
                    myCommand.Parameters.AddWithValue("@Template", fptmp)
                    myCommand.Parameters.AddWithValue("@fingerNo", fingerNo)
                    myCommand.ExecuteNonQuery()
                End Using

            End If

        Catch ex As Exception
            Main.WriteError_To_Listbox(SN & "-->Finger:Sql:" & Format(Now, "dd-MMM-yyy HH:mm ") & ex.Message + "|" + ex.StackTrace)
        End Try
    End Sub
End Class
