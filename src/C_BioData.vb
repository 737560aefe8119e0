' Receives an HTTP request body from a biometric device and stores its template records in SQL
' Server. Biolog strips the header at the first blank line, and BioDataprocess walks the body line
' by line, handing each line to saveenfplog or saveBioDatalog. Each of these splits its line on
' tabs into class fields, then upserts one row with a parameterised IF EXISTS update-else-insert.
' The raw request is kept in temp so error paths can dump it to a file under ErrorFile next to the
' executable. A parse failure in either save method throws, which ends the line loop early; SQL
' failures are only logged and the loop goes on.
Imports System.Data.SqlClient
Imports System.IO
Imports System.Text
Imports System.Windows.Forms
Imports System.Math

''' <summary>
''' Holds per-request parse state in fields, so one instance handles one request at a time; SN only
''' tags log lines and error file names here.
''' </summary>
Public Class C_BioData

    Dim TmpNameSQL As String
    Dim dr As DataRow
    Public SN As String
    Public MachID As String
    Public chkNewFW As Boolean

    Dim sb As StringBuilder
    Dim CountAtLog As Integer

    Dim sb_UserInfo As StringBuilder
    Dim sb_UserInfo2 As StringBuilder
    Dim CountUserInfo As Integer

    Dim Main As Mainserver
    Dim MemDB As C_DataBase

    Dim temp As String
    Dim iLoop As Integer = 0

    ''' <summary>
    ''' Main receives error text for its list box, and MemDB supplies the connection string for
    ''' every database call.
    ''' </summary>
    Public Sub New(ByVal xMain As Mainserver, ByVal xMemDB As C_DataBase)
        Main = xMain
        MemDB = xMemDB
    End Sub

    Public Function Biolog(ByVal sBuffer As String) As Boolean
        ' this time the buffer arrives is the data from the plain http get data 
        ' first we have to seperate the data from the get header

        Biolog = True

        ' Kept whole, header included, so the error handlers can write the complete request to a
        ' file.
        temp = sBuffer

        Dim vPos As Integer
        Dim vRecvData As String

        Try
            ' The search starts at index 1, and the body begins four characters after the match,
            ' just past CR LF CR LF; a match at 120 makes the body start at 124.
            vPos = sBuffer.IndexOf(vbCrLf & vbCrLf, 1) 'mencari posisi Dua line kosong di header region
            vRecvData = sBuffer.Substring(vPos + 4) ' vPos adalah final of header seperti diatas tadi
        Catch ex As Exception
            ' Only this header step can make Biolog return False; failures inside BioDataprocess
            ' are handled there and leave the result True.
            Biolog = False
            Main.WriteError_To_Listbox(SN & "-->Oplog:IN:" & Format(Now, "dd-MMM-yyy HH:mm ") & ex.Message & "|" & ex.StackTrace)
            Exit Function
        End Try

        ' Lines may end in CR LF or LF; BioDataprocess splits on either, so no field keeps a CR.
        BioDataprocess(vRecvData)
    End Function

    Private Sub BioDataprocess(ByVal sBuffer As String)
        ' Reset on each call because the counter is a field, which the save methods also write
        ' into their error dumps.
        iLoop = 0
        Try
            Dim a() As String = sBuffer.Replace(vbCrLf, vbLf).Split(vbLf)
            For Each line In a
                iLoop += 1
                ' Blank lines count toward the 500-line cap too; lines before the cap have already
                ' been written to the database and stay saved.
                If iLoop > 500 Then
                    Main.WriteError_To_Listbox(SN & "-->" & Format(Now, "dd-MMM-yyy HH:mm ") & " Opt Loop Error ")
                    Dim InfoSavefile As String = Application.StartupPath & "\ErrorFile\" & Format(Now, "dd-MMM-yyyy HH-mm-ss") & "ErrorOptOverLoop" & SN & ".txt"
                    File.AppendAllText(InfoSavefile, temp & vbCrLf, Encoding.UTF8)
                    Exit Sub

                End If
                ' Blank and whitespace-only lines, such as the empty piece after a trailing LF,
                ' are skipped.
                If line.Trim = "" Then Continue For
                If line.Trim.Length <> 0 Then

                    ' "BIODATA Pin" lines go to ZFP_BioTemplate and "FP PIN" lines to
                    ' ZFP_PersonFinger; other lines are skipped.
                    If InStr(line, "BIODATA Pin") > 0 Then

                        saveBioDatalog(line)
                    ElseIf InStr(line, "FP PIN") > 0 Then
                        saveenfplog(line)
                    End If
                End If
            Next
        Catch ex As Exception
            ' Reached when a save method rethrows after a parse failure, so lines after the bad
            ' one are not processed; the exception text is put before temp in the dump.
            Dim oplogSavefile As String = Application.StartupPath & "\ErrorFile\" & Format(Now, "dd-MMM-yyyy HH-mm-ss") & "Errorenoplogprocess" & SN & ".txt"
            temp = ex.Message & vbCrLf & ex.StackTrace & vbCrLf & temp
            File.AppendAllText(oplogSavefile, temp & vbCrLf, Encoding.UTF8)

        End Try
    End Sub

    ''' <summary>
    ''' Parse results live in fields rather than locals so the second Try block can read what the
    ''' first one split out.
    ''' </summary>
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
    ''' Expects at least four tabs: field 1 is the card, field 2 the finger ID, and everything after
    ''' the fourth tab is the template; only these three are stored.
    ''' </summary>
    Public Sub saveenfplog(ByVal enfplog As String)
        Try
            ' "PIN" sits at index 3 of a line starting "FP PIN", so the guard passes for lines
            ' routed here by BioDataprocess.
            If enfplog.IndexOf("PIN", 0) > 0 Then

                ' With too few tabs, IndexOf returns -1 and Substring throws; the Catch below then
                ' logs, dumps the line and rethrows.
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
            Dim ActLogSavefile As String = Application.StartupPath & "\ErrorFile\" & Format(Now, "dd-MMM-yyyy HH-mm-ss") & "ErrorEnfplog" & SN & ".txt"
            File.AppendAllText(ActLogSavefile, temp & vbCrLf & "---xxxxxxxxxx---:" & iLoop & vbCrLf & enfplog & vbCrLf & enfplog.Length, Encoding.UTF8)
            ' Rethrowing makes BioDataprocess abandon the rest of the body instead of storing
            ' later lines.
            Throw New Exception("exit loop")
        End Try
        Dim Card_No_fpenrolldata, FingerID_fpenrolldata, TemplateV10_fpenrolldata, FingerNo_fpenrolldata As String

        Try
            If enfplog.IndexOf("PIN", 0) > 0 Then

                ' Key prefixes and single quotes are stripped; "FP PIN=1001" gives card "1001",
                ' and "FID=6" gives "6".
                Card_No_fpenrolldata = EnFPid.Replace("FP PIN=", "").Replace("'", "")
                FingerID_fpenrolldata = enfpnum1.Replace("FID=", "").Replace("'", "")
                TemplateV10_fpenrolldata = enfpnum4.Replace("TMP=", "").Replace("'", "")
                ' Reverses the order within each group of five: IDs 0–4 map to 5–1 and IDs 5–9 map
                ' to 10–6, so FID 2 gives 3 and FID 7 gives 8. Any other ID leaves the number
                ' Nothing, which the & "" below turns into an empty string.
                If FingerID_fpenrolldata = "0" Then FingerNo_fpenrolldata = "5"
                If FingerID_fpenrolldata = "1" Then FingerNo_fpenrolldata = "4"
                If FingerID_fpenrolldata = "2" Then FingerNo_fpenrolldata = "3"
                If FingerID_fpenrolldata = "3" Then FingerNo_fpenrolldata = "2"
                If FingerID_fpenrolldata = "4" Then FingerNo_fpenrolldata = "1"
                If FingerID_fpenrolldata = "5" Then FingerNo_fpenrolldata = "10"
                If FingerID_fpenrolldata = "6" Then FingerNo_fpenrolldata = "9"
                If FingerID_fpenrolldata = "7" Then FingerNo_fpenrolldata = "8"
                If FingerID_fpenrolldata = "8" Then FingerNo_fpenrolldata = "7"
                If FingerID_fpenrolldata = "9" Then FingerNo_fpenrolldata = "6"
                ' Upsert keyed on card and finger ID, so a re-enrolled finger replaces its
                ' template and finger number instead of adding a row.
                Dim savefpTemplate As String = "IF EXISTS(select * from ZFP_PersonFinger where PersonCardID=@CardNo AND fingerID=@FingerID) " & vbCrLf & _
 " update ZFP_PersonFinger set Template=@Template,fingerNo=@FingerNo where PersonCardID=@CardNo AND fingerID=@FingerID " & vbCrLf & _
   "else  " & vbCrLf & _
"  INSERT INTO ZFP_PersonFinger(PersonCardID,fingerID,Template,fingerNo) values(@CardNo,@FingerID,@Template,@FingerNo)"
                'if the log is not exist, insert
                Using conblog As New SqlConnection(MemDB.C_ConStr)
                    conblog.Open()
                    Dim com As New SqlCommand(savefpTemplate, conblog)
                    ' All four values go in as strings; & "" turns a Nothing into an empty string.
                    com.Parameters.AddWithValue("@CardNo", Card_No_fpenrolldata & "")
                    com.Parameters.AddWithValue("@FingerID", FingerID_fpenrolldata & "")
                    com.Parameters.AddWithValue("@Template", TemplateV10_fpenrolldata & "")
                    com.Parameters.AddWithValue("@FingerNo", FingerNo_fpenrolldata & "")

                    com.ExecuteNonQuery()
                End Using

            End If


        Catch ex As Exception
            ' SQL failures are only logged, so BioDataprocess goes on to the next line.
            Main.WriteError_To_Listbox(SN & "-->Finger:Sql:" & Format(Now, "dd-MMM-yyy HH:mm ") & ex.Message & "|" & ex.StackTrace)
        End Try

    End Sub

    Dim EnBioid As String
    Dim stillBio1 As String
    Dim bionum1 As String
    Dim stillbio2 As String
    Dim bionum2 As String
    Dim stillbio3 As String
    Dim bionum3 As String
    Dim stillbio4 As String
    Dim bionum4 As String
    Dim stillbio5 As String
    Dim bionum5 As String
    Dim stillbio6 As String
    Dim bionum6 As String
    Dim stillbio7 As String
    Dim bionum7 As String
    Dim stillbio8 As String
    Dim bionum8 As String
    Dim stillbio9 As String
    Dim bionum9 As String

    ''' <summary>
    ''' Expects at least nine tabs: the nine fields before them hold card, No, Index, Valid, Duress,
    ''' Type, MajorVer, MinorVer and Format, and everything after the ninth tab is the template.
    ''' </summary>
    Public Sub saveBioDatalog(ByVal Biolog As String)
        Try

            ' "Pin" is at index 8 of a line starting "BIODATA Pin"; a line without it skips both
            ' parsing and saving.
            If Biolog.IndexOf("Pin", 0) > 0 Then

                EnBioid = Biolog.Substring(0, Biolog.IndexOf(vbTab, 0))
                stillBio1 = Biolog.Substring(Biolog.IndexOf(vbTab, 0) + 1)
                bionum1 = stillBio1.Substring(0, stillBio1.IndexOf(vbTab, 0))

                stillbio2 = stillBio1.Substring(stillBio1.IndexOf(vbTab, 0) + 1)
                bionum2 = stillbio2.Substring(0, stillbio2.IndexOf(vbTab, 0))

                stillbio3 = stillbio2.Substring(stillbio2.IndexOf(vbTab, 0) + 1)
                bionum3 = stillbio3.Substring(0, stillbio3.IndexOf(vbTab, 0))

                stillbio4 = stillbio3.Substring(stillbio3.IndexOf(vbTab, 0) + 1)
                bionum4 = stillbio4.Substring(0, stillbio4.IndexOf(vbTab, 0))

                stillbio5 = stillbio4.Substring(stillbio4.IndexOf(vbTab, 0) + 1)
                bionum5 = stillbio5.Substring(0, stillbio5.IndexOf(vbTab, 0))

                stillbio6 = stillbio5.Substring(stillbio5.IndexOf(vbTab, 0) + 1)
                bionum6 = stillbio6.Substring(0, stillbio6.IndexOf(vbTab, 0))

                stillbio7 = stillbio6.Substring(stillbio6.IndexOf(vbTab, 0) + 1)
                bionum7 = stillbio7.Substring(0, stillbio7.IndexOf(vbTab, 0))

                stillbio8 = stillbio7.Substring(stillbio7.IndexOf(vbTab, 0) + 1)
                bionum8 = stillbio8.Substring(0, stillbio8.IndexOf(vbTab, 0))

                stillbio9 = stillbio8.Substring(stillbio8.IndexOf(vbTab, 0) + 1)
                bionum9 = stillbio9
            End If

        Catch ex As Exception
            Main.WriteError_To_Listbox(SN & "-->Face:Save:" & Format(Now, "dd-MMM-yyy HH:mm ") & ex.Message & "|" & ex.StackTrace)
            Dim ActLogSavefile As String = Application.StartupPath & "\ErrorFile\" & Format(Now, "dd-MMM-yyyy HH-mm-ss") & "ErrorFacelog" & SN & ".txt"
            File.AppendAllText(ActLogSavefile, temp & vbCrLf & "---xxxxxxxxxx---:" & iLoop & vbCrLf & Biolog & vbCrLf & Biolog.Length, Encoding.UTF8)

            ' As on the finger path, this throw ends BioDataprocess's loop for the request.
            Throw New Exception("exit loop")
        End Try
        Try
            If Biolog.IndexOf("Pin", 0) > 0 Then


                Dim Card_No_facetemplate, Index_facetemplate, BioType_facetemplate, No_facetemplate, ValidFlag_facetemplate, IsDuress_facetemplate, MajorVer_facetemplate, MinorVer_facetemplate, DataFormat_facetemplate, Template_facetemplate As String

                ' Each field loses its key prefix and any single quotes, so "Index=3" becomes "3".
                Card_No_facetemplate = EnBioid.Replace("BIODATA Pin=", "").Replace("'", "")
                No_facetemplate = bionum1.Replace("No=", "").Replace("'", "")
                Index_facetemplate = bionum2.Replace("Index=", "").Replace("'", "")
                ValidFlag_facetemplate = bionum3.Replace("Valid=", "").Replace("'", "")
                IsDuress_facetemplate = bionum4.Replace("Duress=", "").Replace("'", "")
                BioType_facetemplate = bionum5.Replace("Type=", "").Replace("'", "")
                MajorVer_facetemplate = bionum6.Replace("MajorVer=", "").Replace("'", "")
                MinorVer_facetemplate = bionum7.Replace("MinorVer=", "").Replace("'", "")
                DataFormat_facetemplate = bionum8.Replace("Format=", "").Replace("'", "")
                Template_facetemplate = bionum9.Replace("Tmp=", "").Replace("'", "")

                ' Upsert keyed on card, template index and biometric type, so one person can hold
                ' several template types and indexes.
                Dim savefaceTemplate As String = "IF EXISTS(select * from ZFP_BioTemplate where PersonCardID=@CardNo and TemplateIndex=@TemplateIndex and BioType=@BioType) " & vbCrLf & _
      " update ZFP_BioTemplate set TemplateNo=@TemplateNo,ValidFlag=@ValidFlag,IsDuress=@IsDuress,MajorVer=@MajorVer,MinorVer=@MinorVer,DataFormat=@DataFormat,Template=@Template where PersonCardID=@CardNo AND TemplateIndex=@TemplateIndex and BioType=@BioType " & vbCrLf & _
        "else  " & vbCrLf & _
      "  INSERT INTO ZFP_BioTemplate(PersonCardID,TemplateIndex,BioType,TemplateNo,ValidFlag,IsDuress,MajorVer,MinorVer,DataFormat,Template) values(@CardNo,@TemplateIndex,@BioType,@TemplateNo,@ValidFlag,@IsDuress,@MajorVer,@MinorVer,@DataFormat,@Template)"

                'if the log is not exist, insert
                Using conblog As New SqlConnection(MemDB.C_ConStr)
                    conblog.Open()
                    Dim com As New SqlCommand(savefaceTemplate, conblog)
                    ' Val makes card, index, type and format numeric (Double): "1001" gives 1001,
                    ' an empty string 0, and "12ab" 12; the other fields stay strings.
                    com.Parameters.AddWithValue("@CardNo", Val(Card_No_facetemplate & ""))
                    com.Parameters.AddWithValue("@TemplateIndex", Val(Index_facetemplate & ""))
                    com.Parameters.AddWithValue("@BioType", Val(BioType_facetemplate & ""))
                    com.Parameters.AddWithValue("@TemplateNo", No_facetemplate & "")
                    com.Parameters.AddWithValue("@ValidFlag", ValidFlag_facetemplate & "")
                    com.Parameters.AddWithValue("@IsDuress", IsDuress_facetemplate & "")
                    com.Parameters.AddWithValue("@MajorVer", MajorVer_facetemplate & "")
                    com.Parameters.AddWithValue("@MinorVer", MinorVer_facetemplate & "")
                    com.Parameters.AddWithValue("@DataFormat", Val(DataFormat_facetemplate & ""))
                    com.Parameters.AddWithValue("@Template", Template_facetemplate & "")
                    com.ExecuteNonQuery()
                End Using
            End If
        Catch ex As Exception
            ' Logged only; the next line is still processed.
            Main.WriteError_To_Listbox(SN & "-->BioData:Sql:" & Format(Now, "dd-MMM-yyy HH:mm ") & ex.Message & "|" & ex.StackTrace)
        End Try
    End Sub


End Class
