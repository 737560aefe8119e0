''' <summary>
''' Parses face template records from an uploaded text buffer and upserts each one into
''' ZFP_PersonFace, following the same path as the finger records. Facelog_Process keeps the raw
''' buffer in temp and strips the header up to the first blank line. Faceprocess splits the body
''' into at most five entries, and saveFacelog parses each record into class fields and then writes
''' it. A parse failure ends the batch, while a database failure skips only that record.
''' </summary>
Public Class C_face

    Dim TmpNameSQL As String
    Public SN As String
    Public MachID As String
    Dim Main As Mainserver
    Dim MemDB As C_DataBase
    ''' <summary>
    ''' Raw upload kept for the error files. The outer catch of Faceprocess puts the exception text
    ''' in front of it.
    ''' </summary>
    Private temp As String
    Dim iLoop As Integer = 0



    Public Sub New(ByVal xMain As Mainserver, ByVal xMemDB As C_DataBase)
        Main = xMain
        MemDB = xMemDB
    End Sub


    Public Sub Facelog_Process(ByVal sBuffer As String)
        temp = sBuffer 'copy sbufer fortest
        Dim i As Integer
        Dim sBuffer1 As String
        Try
            ' Same header split as the finger path: the body is the text from four characters
            ' after the first CR LF CR LF onward.
            i = sBuffer.IndexOf(vbCrLf + vbCrLf, 1)
            sBuffer1 = sBuffer.Substring(i + 4)
        Catch ex As Exception
            Main.WriteError_To_Listbox(SN & "-->Face:IN:" & Format(Now, "dd-MMM-yyy HH:mm ") & ex.Message + "|" + ex.StackTrace)
            Return
        End Try
        Faceprocess(sBuffer1)
    End Sub
    Public Sub Faceprocess(ByVal sBuffer As String)
        iLoop = 0
        ' Each LF or CR LF separated line is one record, and blank lines count toward the
        ' five-line limit.
        Dim result() As String = sBuffer.Replace(vbCrLf, vbLf).Split(vbLf)
        Try
            For Each record As String In result
                iLoop = iLoop + 1
                ' The sixth entry writes the raw buffer to an ErrorFaceOverLoop file and ends the
                ' batch.
                If iLoop > 5 Then
                    Main.WriteError_To_Listbox(SN & "-->" & Format(Now, "dd-MMM-yyy HH:mm ") & " Finger Loop Error ")
                    Dim ErrorFile = Application.StartupPath & "\ErrorFile\" & Format(Now, "dd-MMM-yyyy HH-mm-ss") & "ErrorFaceOverLoop" & SN & ".txt"
                    System.IO.File.AppendAllText(ErrorFile, temp & vbCrLf, System.Text.Encoding.UTF8)
                    Return
                End If
                If record.Trim = "" Then
                Else
                    saveFacelog(record)
                End If
            Next
        Catch ex As Exception
            ' Reached through the exit loop exception from saveFacelog, so one malformed record
            ' stops all later records in the upload.
            Dim ErrorFile = Application.StartupPath & "\ErrorFile\" & Format(Now, "dd-MMM-yyyy HH-mm-ss") & "Errorfacelogprocess" & SN & ".txt"
            temp = ex.Message + vbCrLf + ex.StackTrace + vbCrLf + temp
            System.IO.File.AppendAllText(ErrorFile, temp & vbCrLf, System.Text.Encoding.UTF8)
        End Try
    End Sub

    Dim EnFaceid As String
    Dim stillface1 As String
    Dim facenum1 As String
    Dim stillface2 As String
    Dim facenum2 As String
    Dim stillface3 As String
    Dim facenum3 As String
    Dim stillface4 As String
    Dim facenum4 As String

    ''' <summary>
    ''' Record fields in order: FACE PIN=, FID=, SIZE=, VALID=, then TMP=, which takes everything
    ''' after the fourth tab. Fewer than four tabs makes Substring throw; the failure is logged with
    ''' the record and rethrown.
    ''' </summary>
    Public Sub saveFacelog(ByVal facelog As String)
        Try

            ' PIN must occur at index 1 or later; other lines are ignored.
            If facelog.IndexOf("PIN", 0) > 0 Then

                EnFaceid = facelog.Substring(0, facelog.IndexOf(vbTab, 0))
                stillface1 = facelog.Substring(facelog.IndexOf(vbTab, 0) + 1) 'escape first vbTab

                facenum1 = stillface1.Substring(0, stillface1.IndexOf(vbTab, 0))
                stillface2 = stillface1.Substring(stillface1.IndexOf(vbTab, 0) + 1)

                facenum2 = stillface2.Substring(0, stillface2.IndexOf(vbTab, 0))
                stillface3 = stillface2.Substring(stillface2.IndexOf(vbTab, 0) + 1)

                facenum3 = stillface3.Substring(0, stillface3.IndexOf(vbTab, 0))
                stillface4 = stillface3.Substring(stillface3.IndexOf(vbTab, 0) + 1)
                facenum4 = stillface4

            End If
        Catch ex As Exception
            Main.WriteError_To_Listbox(SN & "-->Face:Save:" & Format(Now, "dd-MMM-yyy HH:mm ") & ex.Message + "|" + ex.StackTrace)
            Dim ErrorFile = Application.StartupPath & "\ErrorFile\" & Format(Now, "dd-MMM-yyyy HH-mm-ss") & "ErrorFacelog" & SN & ".txt"
            System.IO.File.AppendAllText(ErrorFile, temp & vbCrLf & "---xxxxxxxxxx---:" & iLoop & vbCrLf & facelog & vbCrLf & facelog.Length, System.Text.Encoding.UTF8)
            Throw New Exception("exit loop")
        End Try

        ' Database or conversion errors here are logged, and the record is skipped.
        Try

            If facelog.IndexOf("PIN", 0) > 0 Then

                ' Prefixes and single quotes are removed. Example: FACE PIN=12 gives id 12, and
                ' FID=0 gives fid 0.
                Dim id As String = EnFaceid.Replace("FACE PIN=", "").Replace("'", "")
                Dim fid As String = facenum1.Replace("FID=", "").Replace("'", "")
                Dim tmp As String = facenum4.Replace("TMP=", "").Replace("'", "")

                Dim size As String = facenum2.Replace("SIZE=", "").Replace("'", "")
                Dim valid As String = facenum3.Replace("VALID=", "").Replace("'", "")
                ' Keyed on PersonCardID and FID. An existing row gets its template, size and valid
                ' value replaced; otherwise a new row is inserted.
                Dim SQLFACE As String = "IF EXISTS(select * from ZFP_PersonFace where PersonCardID=@PersonCardID AND FID=@FID) " & vbCrLf & _
    " update ZFP_PersonFace set Template=@Template,Size_=@Size,Valid_=@Valid where PersonCardID=@PersonCardID AND FID=@FID " & vbCrLf & _
    "else  " & vbCrLf & _
    "  INSERT INTO ZFP_PersonFace(PersonCardID,FID,Template,Size_,Valid_) values(@PersonCardID,@FID,@Template,@Size,@Valid)"
                Using mySQLConnection As System.Data.SqlClient.SqlConnection = New System.Data.SqlClient.SqlConnection(MemDB.C_ConStr)
                    mySQLConnection.Open()
                    Dim myCommand As System.Data.SqlClient.SqlCommand = New System.Data.SqlClient.SqlCommand(SQLFACE, mySQLConnection)
                    myCommand.Parameters.AddWithValue("@PersonCardID", id)
                    myCommand.Parameters.AddWithValue("@FID", fid)
                    myCommand.Parameters.AddWithValue("@Template", tmp)
                    ' Val reads the leading number of the size text, so SIZE=abc binds 0. This
                    ' value is passed as a Double, while the other values stay strings.
                    myCommand.Parameters.AddWithValue("@Size", Val(size))
                    myCommand.Parameters.AddWithValue("@Valid", valid)
                    myCommand.ExecuteNonQuery()
                End Using


            End If

        Catch ex As Exception
            Main.WriteError_To_Listbox(SN & "-->Face:Sql:" & Format(Now, "dd-MMM-yyy HH:mm ") & ex.Message + "|" + ex.StackTrace)
        End Try
    End Sub
    
End Class
