Imports System.Net.Mail
Imports System.Text
Imports System.Net.Sockets
Imports System.IO
''' <summary>
''' Serves one HTTP request from a device on a raw socket. The caller must assign mySocket before
''' calling Analysis. Analysis picks the database, then hands the bytes to cdataProcess,
''' getrequestProcess or devicecmdProcess. Those methods parse the serial into SN and the version
''' into sHttpVersion, and replace ck_manchine, so later steps on the same instance read what
''' earlier steps left. Every reply path writes a header and body and then closes mySocket.
''' </summary>
Public Class Client_Tcp
    Dim PathofImage As String = "" 'path of image'
    ''' <summary>
    ''' Content type used for every reply this class sends.
    ''' </summary>
    Dim sMimeType1 As String = "text/plain"
    Dim machineSN As String
    ''' <summary>
    ''' Leading digits of the serial that the last cdata or getrequest parse found; it prefixes
    ''' every log line.
    ''' </summary>
    Dim SN As String
    ''' <summary>
    ''' Text such as "HTTP/1.1", cut from the request line by the latest parse and passed to
    ''' SendHeader.
    ''' </summary>
    Dim sHttpVersion As String = ""
    ''' <summary>
    ''' Public so the owner can attach the accepted socket; each reply path closes it, so one
    ''' instance serves one request.
    ''' </summary>
    Public mySocket As System.Net.Sockets.Socket
    ''' <summary>
    ''' Starts as a fresh C_Machine and is swapped for the object ProcessCheckMachine returns on
    ''' each request; its stamps and flags carry state between the cdata and getrequest handlers.
    ''' </summary>
    Dim ck_manchine As C_Machine
    Private Main As Mainserver
    Dim ck_ManchineRegister As C_Server
    Dim xDataBase As C_DataBase 'object

    Public Sub New(ByVal xMain As Mainserver)
        Main = xMain
        ' ck_manchine must exist before any handler runs, because the handlers call
        ' ProcessCheckMachine on it.
        ck_manchine = New C_Machine(Main)

    End Sub
    ''' <summary>
    ''' Entry point for one received buffer: decodes it, reads the serial, picks a database and
    ''' connection, then runs every handler whose path keyword appears in the text.
    ''' </summary>
    Public Sub Analysis(ByVal bReceive() As Byte)
        Dim s As String
        Dim sSugn As String
        Dim sDBName As String = ""
        Dim Conn As String = ""
        Dim xMemDB As New C_DataBase(Main)
        Dim sMachineSN As String
        Try
            ' Substring(0, 70) throws for buffers shorter than 70 characters, so such requests are
            ' dropped with no reply.
            s = System.Text.Encoding.ASCII.GetString(bReceive)
            sSugn = s.Substring(0, 70)
        Catch ex As Exception
            Exit Sub
        End Try
        If InStr(s, "SN=") > 0 Then
            ' Mid and InStr are both 1-based, so this takes 16 characters starting at "SN=", and
            ' removing the prefix leaves at most 13; for "SN=ABC1234567890&x" it yields
            ' "ABC1234567890".
            sMachineSN = Mid(s, InStr(s, "SN="), 16).Replace("SN=", "") & ""
        End If
        ' With more than one in-memory database, the registry lookup decides which database and
        ' connection string this serial uses; with one or none, the module-wide defaults apply.
        If C_DataBase.MemDB.Values.Count > 1 Then
            ck_ManchineRegister = New C_Server()
            Dim ck_Register As C_Server = ck_ManchineRegister.CheckMachineREG(sMachineSN)
            sDBName = ck_Register.TDBName
            Conn = ck_Register.C_ConStr
            ' An empty database name means the serial is not registered: the device still gets an
            ' "OK" reply, but nothing it sent is stored.
            If ck_Register.TDBName = "" Then
                Main.WriteError_To_Listbox(sMachineSN & "--> ไม่มีในระบบ")
                SendOK(bReceive)
                Exit Sub
            End If
            Main.WriteError_To_Listbox(sMachineSN & "--> มีในระบบ")
            Main.WriteError_To_Listbox(sMachineSN & "--> " & ck_Register.TDBName)
        Else
            sDBName = ModulClass.TDBName
            Conn = ModulClass.xConRegisty
        End If
        xDataBase = New C_DataBase(Main)
        ' The C_DataBase returned here carries SendLang and C_ConStr for every handler below; the
        ' instance created at declaration is replaced.
        xMemDB = xDataBase.CheckDataBase(sDBName, Conn)
        ' The keyword tests are not exclusive and use > 0 because the path follows the method
        ' word; a buffer holding several keywords runs several branches.
        If (s.IndexOf("cdata?") > 0) Then
            Try
                cdataProcess(bReceive, sDBName, xMemDB)
            Catch ex As Exception
                Main.WriteError_To_Listbox(SN & "-->Receive cdata:" & Format(Now, "dd-MMM-yyy HH:mm ") & ex.Message & "|" & ex.StackTrace)
            End Try
            Try
                ' When SendLang is "T", the text is decoded again only for the log: as UTF-8 for
                ' new firmware, otherwise with code page windows-874. The later keyword tests then
                ' run on this re-decoded string.
                If xMemDB.SendLang = "T" Then
                    If ck_manchine.chkNewFW = True Then
                        s = System.Text.Encoding.UTF8.GetString(bReceive)

                    Else
                        s = System.Text.Encoding.GetEncoding("windows-874").GetString(bReceive)
                    End If

                End If
                Main.WriteText_To_Listbox(sMachineSN & " Receive cdata|" & s)
            Catch ex As Exception
                Main.WriteText_To_Listbox(sMachineSN & " Receive cdata|" & s)
            End Try
        End If

        If (s.IndexOf("getrequest?") > 0) Then
            Main.WriteText_To_Listbox(sMachineSN & " Receive getrequest|" & s & Now)
            Try
                getrequestProcess(bReceive, sDBName, xMemDB)
            Catch ex As Exception
                Main.WriteError_To_Listbox(SN & "-->Receive getrequest:" & Format(Now, "dd-MMM-yyy HH:mm ") & ex.Message & "|" & ex.StackTrace)
            End Try
        End If
        If (s.IndexOf("devicecmd?") > 0) Then
            Main.WriteText_To_Listbox(sMachineSN & " Receive devicecmd|" & s)
            Try
                ' getrequestProcess sends the reply and closes the socket whenever its parse step
                ' succeeds, so devicecmdProcess only reads the bytes already received and relies
                ' on the SN and ck_manchine that call set.
                getrequestProcess(bReceive, sDBName, xMemDB)
                devicecmdProcess(bReceive, xMemDB)
            Catch ex As Exception
                Main.WriteError_To_Listbox(SN & "-->Receive devicecmd:" & Format(Now, "dd-MMM-yyy HH:mm ") & ex.Message & "|" & ex.StackTrace)
            End Try
        End If
        If (s.IndexOf("fdata?") > 0) Then
            Main.WriteText_To_Listbox(sMachineSN & " Receive fdata|" & s)
            Try
                ' fdata requests take the same path as getrequest; its GET test only matches
                ' "getrequest", so unless the body is a photo upload the reply is "OK".
                getrequestProcess(bReceive, sDBName, xMemDB)
            Catch ex As Exception
                Main.WriteError_To_Listbox(SN & "-->Receive fdata:" & Format(Now, "dd-MMM-yyy HH:mm ") & ex.Message & "|" & ex.StackTrace)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Replies with a bare "OK" and closes the socket. The version is the 8 characters from the
    ''' first "HTTP" after index 0, and the method throws when no "HTTP" follows.
    ''' </summary>
    Public Sub SendOK(ByVal bReceive() As Byte)

        Dim s As String
        s = System.Text.Encoding.ASCII.GetString(bReceive)
        sHttpVersion = ""

        sHttpVersion = s.Substring(s.IndexOf("HTTP", 1), 8)

        Dim iTotBytes As Integer = 0
        Dim bSendData() As Byte
        bSendData = Encoding.ASCII.GetBytes("OK")
        iTotBytes = bSendData.Length
        SendHeader(sHttpVersion, sMimeType1, iTotBytes, " 200 OK")
        SendToBrowser(bSendData)
        mySocket.Close()

    End Sub
    ''' <summary>
    ''' Decodes the device's command-result post as UTF-8 and passes it to C_Devicecmd, tagged with
    ''' the SN and MachID from the preceding getrequestProcess call.
    ''' </summary>
    Public Sub devicecmdProcess(ByVal bReceive() As Byte, ByVal xMemDB As C_DataBase)
        Dim s As String
        s = System.Text.Encoding.UTF8.GetString(bReceive)
        Dim chk As String = ""
        chk = s

        ' A missing "Return=0" is only logged; both branches still hand the text to
        ' Devicecmd_Process.
        If Not chk.IndexOf("Return=0") > 0 Then
            Main.WriteText_To_Listbox(SN & "-->Error! Please try again! [Response Device]")

            Try
                Dim ck_devicecmd As New C_Devicecmd(Main, xMemDB)
                ck_devicecmd.SN = SN
                ck_devicecmd.MachID = ck_manchine.MachID
                ck_devicecmd.Devicecmd_Process(s)
            Catch ex As Exception

                Main.WriteError_To_Listbox(SN & "-->devicecmdProcess:" & Format(Now, "dd-MMM-yyy HH:mm ") & ex.Message & "|" & ex.StackTrace)

            End Try

        Else

            If chk.IndexOf("Return=0") > 0 Then

                Try
                    Dim ck_devicecmd As New C_Devicecmd(Main, xMemDB)
                    ck_devicecmd.SN = SN
                    ck_devicecmd.MachID = ck_manchine.MachID
                    ck_devicecmd.Devicecmd_Process(s)

                Catch ex As Exception
                    Main.WriteError_To_Listbox(SN & "-->devicecmdProcess:" & Format(Now, "dd-MMM-yyy HH:mm ") & ex.Message & "|" & ex.StackTrace)
                End Try

            End If

        End If

    End Sub


    ''' <summary>
    ''' Returns through numberstr the run of leading ASCII digits, since the characters after '/'
    ''' and before ':' are exactly '0' to '9'. It stops at the first other character, so
    ''' "12345&amp;x" gives "12345" and "abc" or an empty string gives "".
    ''' </summary>
    Public Sub getnumber(ByVal sBuffer As String, ByRef numberstr As String)
        numberstr = ""
        Try
            For i As Integer = 0 To sBuffer.Length - 1
                If Asc(sBuffer.Chars(i)) > Asc("/") AndAlso Asc(sBuffer.Chars(i)) < Asc(":") Then
                    numberstr = numberstr & sBuffer.Chars(i)
                Else
                    Exit For
                End If
            Next
        Catch ex As Exception
            Main.WriteError_To_Listbox(SN & "-->getnumber:" & Format(Now, "dd-MMM-yyy HH:mm ") & ex.Message & "|" & ex.StackTrace)
        End Try
    End Sub


    ''' <summary>
    ''' Encodes the moment one day ago as seconds, counting every month as 31 days and years from
    ''' 2000. For year offset 1, month 2, day 3 at 4:05:06 the days are 372+31+2=405, and
    ''' 405*86400+14400+300+6 gives 35006706.
    ''' </summary>
    Public Function TimeStampReTime() As Double
        Dim dtenow As DateTime = Now.AddDays(-1)
        TimeStampReTime = 0
        TimeStampReTime = ((dtenow.Year - 2000) * 12 * 31) + ((dtenow.Month - 1) * 31) + (dtenow.Day - 1)
        TimeStampReTime *= 86400
        TimeStampReTime += dtenow.Hour * 60 * 60
        TimeStampReTime += dtenow.Minute * 60
        TimeStampReTime += dtenow.Second
        Return TimeStampReTime
    End Function
    ''' <summary>
    ''' Handles the cdata path. For a GET it sends the option block the device should use; for a
    ''' POST it routes uploaded tables to their handlers, records the returned stamps on ck_manchine
    ''' and answers "OK".
    ''' </summary>
    Public Sub cdataProcess(ByVal bReceive() As Byte, ByVal xDB_Name As String, ByVal xMemDB As C_DataBase)
        'cdataProcess
        Dim s As String
        s = System.Text.Encoding.ASCII.GetString(bReceive)
        Dim iTotBytes As Integer = 0
        sHttpVersion = ""


        Try

            sHttpVersion = s.Substring(s.IndexOf("HTTP", 1), 8)
            SN = ""
            ' SN first takes only the digits after "SN=", so a serial that starts with letters
            ' leaves SN empty and falls through to the fixed-width parse below.
            machineSN = s.Substring(s.IndexOf("SN=") + 3)
            getnumber(machineSN, SN)

            If SN = "" Then

                ' Takes 22 characters from the first "SN" after index 0 and drops the 3-character
                ' "SN=". If a space or '&' shows more text follows, the value is cut to 13
                ' characters, so "SN=ABC1234567890&optio" becomes "ABC1234567890".
                machineSN = s.Substring(s.IndexOf("SN", 1), 22)
                Try
                    If machineSN.Split(" "c).Length > 1 Or machineSN.Split("&"c).Length > 1 Then
                        Try
                            SN = machineSN.Substring(3)
                            SN = SN.Substring(0, 13)
                            ' Each catch below retries ProcessCheckMachine with whatever SN
                            ' already holds, so the machine lookup runs even when a substring step
                            ' throws.
                            ck_manchine = ck_manchine.ProcessCheckMachine(SN, xMemDB)
                        Catch ex As Exception
                            ck_manchine = ck_manchine.ProcessCheckMachine(SN, xMemDB)
                        End Try


                    Else
                        Try


                            SN = machineSN.Substring(3)
                            ck_manchine = ck_manchine.ProcessCheckMachine(SN, xMemDB)
                        Catch ex As Exception
                            ck_manchine = ck_manchine.ProcessCheckMachine(SN, xMemDB)
                        End Try

                    End If
                Catch ex As Exception
                    Try
                        SN = machineSN.Substring(3)

                        ck_manchine = ck_manchine.ProcessCheckMachine(SN, xMemDB)
                    Catch ex1 As Exception
                        ck_manchine = ck_manchine.ProcessCheckMachine(SN, xMemDB)
                    End Try

                End Try
            Else
                ck_manchine = ck_manchine.ProcessCheckMachine(SN, xMemDB)
            End If

        Catch ex As Exception
            ' A failure while parsing the header returns without sending any reply.
            Main.WriteError_To_Listbox(SN & "-->cdataProcess:IN:" & Format(Now, "dd-MMM-yyy HH:mm ") & ex.Message & "|" & ex.StackTrace)
            Exit Sub
        End Try
        Try

            ' The option reply starts from the stamps last stored on ck_manchine; an empty stored
            ' stamp is sent as an empty value.
            If s.Substring(0, 3) = "GET" Then
                Dim reg_ErrorDelay As String = "60"
                Dim reg_Delay As String = "30"
                Dim reg_Timezone As String = ""
                Dim reg_AutoOffPower As String = ""
                Dim reg_TransTimes As String = ""
                Dim reg_TransInterval As String = ""
                Dim reg_TransFlag As String = ""
                Dim reg_Realtime As String = ""
                Dim reg_Encrypt As String = ""
                Dim BrushTime As String = ""
                Dim Stamp As String = ""
                Dim OpStamp As String = ""
                Dim PhotoStamp As String = ""
                If ck_manchine.ATTLOGStamp.Length > 0 Then
                    Stamp = ck_manchine.ATTLOGStamp

                Else
                    Stamp = ""

                End If
                If ck_manchine.USERINFOStamp.Length > 0 Then
                    BrushTime = ck_manchine.USERINFOStamp

                Else
                    BrushTime = ""

                End If

                If ck_manchine.OPERLOGStamp.Length > 0 Then
                    OpStamp = ck_manchine.OPERLOGStamp

                Else
                    OpStamp = ""

                End If
                If ck_manchine.PHOTOStamp.Length > 0 Then
                    PhotoStamp = ck_manchine.PHOTOStamp

                Else
                    PhotoStamp = ""

                End If
                ' Comman_Check is set by getrequestProcess from the loaded commands and overrides
                ' the stamps sent here. VB Case branches do not fall through, so "RETIMESTAMP"
                ' keeps the stored stamps, while "RETIME6H" sends a stamp from TimeStampReTime.
                Select Case ck_manchine.Comman_Check
                    Case "RELOG"
                        Stamp = ""
                        OpStamp = "1"
                    Case "REPHOTO"
                        PhotoStamp = ""
                    Case "REUSERINFO"
                        OpStamp = ""
                    Case "CHECK"
                        PhotoStamp = ""
                        Stamp = ""
                        OpStamp = ""
                    Case "RETIMESTAMP"
                    Case "RETIME6H"
                        Try
                            Stamp = TimeStampReTime() & ""
                        Catch ex As Exception

                        End Try
                End Select
                Dim Att_Stamp As String = "1"
                Dim Op_Stamp As String = "1"
                Dim Photo_Stamp As String = "1"
                Dim BrushTime_Stamp As String = "1"
                Dim UserInfo_Stamp As String = "1"
                Dim AutoFunVerification As String = "0"
                Dim TransFlag_EvtLstUse As String = "1"
                Dim TransFlag_FullLstUse As String = "1"
                Dim TransFlag_AttLogUse As String = "1"
                ' The nine flags plus a trailing "0" make the ten-character string "1111101110".
                reg_TransFlag = Att_Stamp & Op_Stamp & Photo_Stamp & BrushTime_Stamp & UserInfo_Stamp & AutoFunVerification & TransFlag_EvtLstUse & TransFlag_FullLstUse & TransFlag_AttLogUse & "0"

                reg_Realtime = "1"

                reg_TransTimes = "00:00;14:05"
                reg_Encrypt = "0"

                reg_Timezone = "1"
                reg_TransInterval = "1"
                ' reg_Timezone is emitted as TimeZoneclock= and reg_AutoOffPower as TimeZone= in
                ' the block below.
                reg_AutoOffPower = "7"

                Dim s1 As String = ""
                s1 = "GET OPTION FROM: " & SN & vbCrLf & "Stamp=" & Stamp & vbCrLf & "OpStamp=" & OpStamp & vbCrLf & "PhotoStamp=" & PhotoStamp & vbCrLf & "ErrorDelay=" & reg_ErrorDelay & vbCrLf & "Delay=" & reg_Delay & vbCrLf & "TransTimes=" & reg_TransTimes & vbCrLf & "TransInterval=" & reg_TransInterval & vbCrLf & "TransFlag=" & reg_TransFlag & vbCrLf & "Realtime=" & reg_Realtime & vbCrLf & "Encrypt=" & reg_Encrypt & vbCrLf & "TimeZoneclock=" & reg_Timezone & vbCrLf & "TimeZone=" & reg_AutoOffPower & vbCrLf & "TableNameStamp" & vbCrLf

                Main.WriteText_To_Listbox(SN & " send|" & s1)
                ' Content-Length is taken from these encoded bytes, so header and body length
                ' agree.
                Dim bSendData() As Byte = System.Text.Encoding.GetEncoding("gb2312").GetBytes(s1)

                iTotBytes = bSendData.Length
                SendHeader(sHttpVersion, sMimeType1, iTotBytes, " 200 OK")
                SendToBrowser(bSendData)
                mySocket.Close()
                ' The socket is closed at this point, so the method returns before the POST
                ' branch.
                Exit Sub
            End If
        Catch ex As Exception
            Main.WriteError_To_Listbox(SN & "-->cdataProcess:GET:" & Format(Now, "dd-MMM-yyy HH:mm ") & ex.Message & "|" & ex.StackTrace)
        End Try

        Try

            ' Uploaded tables are processed only for a machine that ProcessCheckMachine marked
            ' valid, but the "OK" reply is sent either way.
            If s.Substring(0, 4) = "POST" Then

                If ck_manchine.IsValidate = True Then
                    ' Attendance records run only when "ATTLOG" is present and neither "OPERLOG"
                    ' nor "OPLOG" is. The stamp is the digits after "Stamp=". Success stores it
                    ' and resets Ck_CountRelog; a failure calls RETIMESTAMP once, until a later
                    ' success clears the counter.
                    If ((s.IndexOf("Stamp", 1) > 0) AndAlso ((s.IndexOf("OPERLOG", 1) < 0) AndAlso ((s.IndexOf("ATTLOG", 1) > 0) AndAlso (s.IndexOf("OPLOG", 1) < 0)))) Then
                        Dim s1 As String = s.Substring(s.IndexOf("Stamp=") + 6)
                        Dim sStamp As String = ""
                        getnumber(s1, sStamp)
                        Dim ck_attlog As New C_attlog(Main, xMemDB)
                        ck_attlog.SN = SN
                        ck_attlog.MachID = ck_manchine.MachID
                        ck_attlog.MachName = ck_manchine.ManchinName
                        If ck_attlog.attlog_Process(s) Then
                            ck_manchine.ATTLOGStamp = sStamp
                            ck_manchine.Ck_CountRelog = 0
                        Else
                            If ck_manchine.Ck_CountRelog = 0 Then
                                ck_manchine.RETIMESTAMP(ck_manchine.MachID, xMemDB)
                                ck_manchine.Ck_CountRelog = 1
                            End If

                        End If

                    End If
                    ' The firmware flag is read from the database, and the body is decoded again
                    ' to match it. The stamp is then re-read from that text, and OPERLOGStamp
                    ' advances only when oplog returns True.
                    If ((s.IndexOf("Stamp", 1) > 0) AndAlso ((s.IndexOf("OPERLOG", 1) > 0))) Then
                        Dim s1 As String = s.Substring(s.IndexOf("Stamp=") + 6)

                        Dim sStamp As String = ""

                        Dim newFW As Boolean = False

                        newFW = GetMachNewFW(ck_manchine.MachID, xMemDB)
                        If xMemDB.SendLang = "T" Then
                            If newFW = True Then
                                s = System.Text.Encoding.UTF8.GetString(bReceive)
                            Else
                                s = System.Text.Encoding.GetEncoding("windows-874").GetString(bReceive)
                            End If

                        End If

                        s1 = s.Substring(s.IndexOf("Stamp=") + 6)


                        getnumber(s1, sStamp)
                        Dim ck_oplog As New C_oplog(Main, xMemDB)
                        ck_oplog.SN = SN
                        ck_oplog.MachID = ck_manchine.MachID
                        ck_oplog.chkNewFW = newFW
                        If ck_oplog.oplog(s) Then
                            ck_manchine.OPERLOGStamp = sStamp

                        End If

                    End If

                    ' The stamp digits are parsed for BIODATA, but none is stored on ck_manchine
                    ' for this table.
                    If ((s.IndexOf("Stamp", 1) > 0) AndAlso ((s.IndexOf("BIODATA", 1) > 0))) Then
                        Dim s1 As String = s.Substring(s.IndexOf("Stamp=") + 6)

                        Dim sStamp As String = ""
                        getnumber(s1, sStamp)
                        Dim ck_BioData As New C_BioData(Main, xMemDB)
                        ck_BioData.SN = SN
                        ck_BioData.MachID = ck_manchine.MachID
                        ck_BioData.Biolog(s)

                    End If

                    ' USERINFOStamp is stored before usinlog runs, so it advances whether or not
                    ' the handler succeeds.
                    If ((s.IndexOf("Stamp", 1) > 0) AndAlso ((s.IndexOf("USERINFO", 1) > 0))) Then
                        Dim s1 As String = s.Substring(s.IndexOf("Stamp=") + 6)

                        Dim sStamp As String = ""
                        getnumber(s1, sStamp)
                        ck_manchine.USERINFOStamp = sStamp
                        Dim ck_user As New C_user(Main, xMemDB)
                        ck_user.SN = SN
                        ck_user.MachID = ck_manchine.MachID
                        ck_user.chkNewFW = GetMachNewFW(ck_manchine.MachID, xMemDB)
                        ck_user.usinlog(s)

                    End If
                    If ((s.IndexOf("Stamp", 1) > 0) AndAlso ((s.IndexOf("FINGERTMP", 1) > 0))) Then
                        Dim s2 As String = s.Substring(s.IndexOf("Stamp=") + 6)

                        Dim sStamp1 As String = ""
                        getnumber(s2, sStamp1)
                        Dim ck_Enfplog As New C_enfplog(Main, xMemDB)
                        ck_Enfplog.SN = SN
                        ck_Enfplog.MachID = ck_manchine.MachID

                        ck_Enfplog.enfplog_Process(s)
                    End If
                    ' Face uploads are matched on "table=FACE"; no stamp is stored for them.
                    If ((s.IndexOf("Stamp", 1) > 0) AndAlso ((s.IndexOf("table=FACE", 1) > 0))) Then
                        Dim ck_face As New C_face(Main, xMemDB)
                        ck_face.SN = SN
                        ck_face.MachID = ck_manchine.MachID
                        ck_face.Facelog_Process(s)
                    End If
                End If
                ' Any POST that got past the header parse is acknowledged with "OK", even when no
                ' table keyword matched or the machine is not valid.
                Dim bSendData2() As Byte = Encoding.ASCII.GetBytes("OK")
                iTotBytes = bSendData2.Length
                SendHeader(sHttpVersion, sMimeType1, iTotBytes, " 200 OK")
                SendToBrowser(bSendData2)
                mySocket.Close()

            End If
        Catch ex As Exception
            Main.WriteError_To_Listbox(SN & "-->cdataProcess:Pos:" & Format(Now, "dd-MMM-yyy HH:mm ") & ex.Message & "|" & ex.StackTrace)
        End Try
    End Sub
    ''' <summary>
    ''' Decodes as UTF-8, resolves the machine as cdataProcess does, and builds sResult: queued
    ''' commands, a scheduled INFO or CHECK, or "OK". It also stores photo uploads. Whenever the
    ''' parse succeeds, it always sends sResult and closes the socket.
    ''' </summary>
    Public Sub getrequestProcess(ByVal bReceive() As Byte, ByVal xDB_Name As String, ByVal xMemDB As C_DataBase)
        Dim s As String
        s = System.Text.Encoding.UTF8.GetString(bReceive)
        Dim sResult As String = ""
        Dim iTotBytes As Integer = 0
        sHttpVersion = ""
        Try
            sHttpVersion = s.Substring(s.IndexOf("HTTP", 1), 8)
            SN = Nothing
            machineSN = s.Substring(s.IndexOf("SN=") + 3)
            getnumber(machineSN, SN)
            If SN = "" Then

                machineSN = s.Substring(s.IndexOf("SN", 1), 22)
                Try
                    If machineSN.Split(" "c).Length > 1 Or machineSN.Split("&"c).Length > 1 Then
                        Try
                            SN = machineSN.Substring(3)
                            SN = SN.Substring(0, 13)
                            ck_manchine = ck_manchine.ProcessCheckMachine(SN, xMemDB)
                        Catch ex As Exception
                            ck_manchine = ck_manchine.ProcessCheckMachine(SN, xMemDB)
                        End Try


                    Else
                        Try


                            SN = machineSN.Substring(3)
                            ck_manchine = ck_manchine.ProcessCheckMachine(SN, xMemDB)
                        Catch ex As Exception
                            ck_manchine = ck_manchine.ProcessCheckMachine(SN, xMemDB)
                        End Try

                    End If
                Catch ex As Exception
                    Try
                        SN = machineSN.Substring(3)

                        ck_manchine = ck_manchine.ProcessCheckMachine(SN, xMemDB)
                    Catch ex1 As Exception
                        ck_manchine = ck_manchine.ProcessCheckMachine(SN, xMemDB)
                    End Try

                End Try
            Else
                ck_manchine = ck_manchine.ProcessCheckMachine(SN, xMemDB)
            End If

        Catch ex As Exception
            Main.WriteError_To_Listbox(SN & "-->getrequestProcess:IN:" & Format(Now, "dd-MMM-yyy HH:mm ") & ex.Message & "|" & ex.StackTrace)
            Exit Sub
        End Try
        sResult = "OK"
        Try
            If s.Substring(0, 3) = "GET" Then
                ' Expects "getrequest" at character 12, which means eight path characters after
                ' "GET "; any other layout leaves sResult at "OK".
                If s.Substring(12, 10) = "getrequest" Then
                    ' Polls that mention "INFO" or "options" get "OK" without loading commands.
                    If s.IndexOf("INFO") > 0 Then
                        sResult = "OK"
                    ElseIf s.IndexOf("options") > 0 Then
                        sResult = "OK"
                    Else
                        If ck_manchine.IsValidate = True Then

                            Dim ck_LoadComman As New C_LoadComman(Main, xMemDB)
                            ck_LoadComman.MachID = ck_manchine.MachID
                            ' LoadComman returns the pending command text for this machine.
                            ' Comman_Check is cleared, then set from ckReStamp when CkClear_Stamp
                            ' is True, and the next cdata GET reads it.
                            sResult = ck_LoadComman.LoadComman

                            ck_manchine.Comman_Check = ""
                            If ck_LoadComman.CkClear_Stamp = True Then
                                ck_manchine.Comman_Check = ck_LoadComman.ckReStamp
                            End If

                            ' With no queued commands, the first poll sends an INFO request. After
                            ' that, INFO goes out when DateDiff counts more than 12 hour
                            ' boundaries since TimeCheckInfo. Otherwise CHECK goes out after more
                            ' than 5, which also sets "RETIME6H" so the next option block carries
                            ' a back-dated Stamp.
                            If sResult = "" Then
                                If Not ck_manchine.TimeCheckInFo_Start = True Then
                                    ck_manchine.TimeCheckInFo_Start = True
                                    sResult = sResult & "C:CM_ID0:INFO" & vbLf
                                Else
                                    If DateDiff(DateInterval.Hour, ck_manchine.TimeCheckInfo, Now) > 12 Then
                                        sResult = sResult & "C:CM_ID0:INFO" & vbLf
                                        ck_manchine.TimeCheckInfo = Now
                                    Else
                                        If DateDiff(DateInterval.Hour, ck_manchine.TimeCheckRETime, Now) > 5 Then
                                            ck_manchine.Comman_Check = "RETIME6H"
                                            sResult = sResult & "C:CM_ID0:CHECK" & vbLf
                                            ck_manchine.TimeCheckRETime = Now
                                        Else
                                            sResult = "OK"
                                        End If


                                    End If
                                End If
                            End If
                        Else
                            sResult = "OK"
                        End If

                    End If
                End If
            End If
        Catch ex As Exception
            Main.WriteError_To_Listbox(SN & "-->getrequestProcess:GET:" & Format(Now, "dd-MMM-yyy HH:mm ") & ex.Message & "|" & ex.StackTrace)
        End Try

        Try
            If s.Substring(0, 4) = "POST" Then


                ' Photo uploads need "Stamp" together with "Photo" or "ATTPHOTO", and no "OPLOG".
                ' The raw bytes go to attpholog alongside the text, and PHOTOStamp is stored
                ' first.
                If ((s.IndexOf("Stamp", 1) > 0) AndAlso ((s.IndexOf("Photo", 1) > 0) OrElse s.IndexOf("ATTPHOTO", 1) > 0) AndAlso (s.IndexOf("OPLOG", 1) < 0)) Then

                    Dim s1 As String = s.Substring(s.IndexOf("Stamp=") + 6)
                    Dim sStamp As String = ""

                    getnumber(s1, sStamp)
                    ck_manchine.PHOTOStamp = sStamp
                    Dim ck_photo As New C_Photo(Main, xMemDB)
                    ck_photo.SN = SN
                    ck_photo.attpholog(s, bReceive)


                End If
            End If
        Catch ex As Exception
            Main.WriteError_To_Listbox(SN & "-->getrequestProcess:Pos:" & Format(Now, "dd-MMM-yyy HH:mm ") & ex.Message & "|" & ex.StackTrace)
        End Try
        ' Only non-trivial replies are logged, to keep routine "OK" polls out of the list.
        If sResult <> "OK" Then
            Main.WriteText_To_Listbox(SN & " send|" & sResult)
        End If

        ' The default encoding is gb2312. When SendLang is "T", the cached chkNewFW on ck_manchine
        ' picks UTF-8 or windows-874, and Content-Length is taken from the chosen bytes.
        Dim bSendData1() As Byte = System.Text.Encoding.GetEncoding("gb2312").GetBytes(sResult)
        If xMemDB.SendLang = "T" Then
            If ck_manchine.chkNewFW = True Then
                bSendData1 = System.Text.Encoding.UTF8.GetBytes(sResult)
            Else
                bSendData1 = System.Text.Encoding.GetEncoding("windows-874").GetBytes(sResult)

            End If
        End If

        iTotBytes = bSendData1.Length
        SendHeader(sHttpVersion, sMimeType1, iTotBytes, " 200 OK")
        SendToBrowser(bSendData1)
        mySocket.Close()


        sResult = ""


    End Sub

    ''' <summary>
    ''' Builds the status line and headers, ending with a blank line, and sends them ahead of the
    ''' body. An empty MIME type becomes "text/html".
    ''' </summary>
    Public Sub SendHeader(ByVal sHttpVersion As String, _
    ByVal sMIMEHeader As String, ByVal iTotBytes As Integer, ByVal sStatusCode As String)
        Dim sBuffer As String = Nothing

        If sMIMEHeader.Length = 0 Then
            sMIMEHeader = "text/html"
        End If
        sBuffer = sBuffer + sHttpVersion + sStatusCode + vbCrLf
        sBuffer = sBuffer + "Server: cx1193719-b" + vbCrLf
        sBuffer = sBuffer + "Content-Type: " + sMIMEHeader + vbCrLf
        sBuffer = sBuffer + "Accept-Ranges: bytes" + vbCrLf
        ' DayOfWeek names come from the enum, so the first three letters give "Mon" to "Sun"
        ' whatever the culture; month names are mapped by hand for the same reason.
        Dim week As String = DateTime.UtcNow.DayOfWeek.ToString().Remove(3)
        Dim month As String = ""
        Select Case DateTime.UtcNow.Month
            Case 1
                month = "Jan"
            Case 2
                month = "Feb"
            Case 3
                month = "Mar"
            Case 4
                month = "Apr"
            Case 5
                month = "May"
            Case 6
                month = "Jun"
            Case 7
                month = "Jul"
            Case 8
                month = "Aug"
            Case 9
                month = "Sep"
            Case 10
                month = "Oct"
            Case 11
                month = "Nov"
            Case 12
                month = "Dec"

        End Select

        Dim hour As String = DateTime.UtcNow.Hour.ToString("00")
        Dim minute As String = DateTime.UtcNow.Minute.ToString("00")
        Dim second As String = DateTime.UtcNow.Second.ToString("00")

        ' The day of the month is printed unpadded while hour, minute and second are padded to two
        ' digits.
        sBuffer = sBuffer + "Date: " + week + ", " & DateTime.UtcNow.Day & " " + month + " " & DateTime.UtcNow.Year & " " & hour & ":" & minute & ":" & second & " GMT" + vbCrLf
        sBuffer = sBuffer + "Content-Length: " & iTotBytes & vbCrLf + vbCrLf
        Dim bSendData() As Byte
        bSendData = System.Text.Encoding.GetEncoding("gb2312").GetBytes(sBuffer)
        SendToBrowser(bSendData)

    End Sub

    ''' <summary>
    ''' Writes the bytes only while the socket reports Connected. Failures are logged and not
    ''' rethrown, so callers still go on to close the socket.
    ''' </summary>
    Public Sub SendToBrowser(ByVal bSendData() As Byte)
        Dim ck As Integer = 0
        Try

            If mySocket.Connected Then
                If (mySocket.Send(bSendData, bSendData.Length, 0) = -1) Then
                    Main.WriteError_To_Listbox(SN & "-->" & Format(Now, "dd-MMM-yyy HH:mm ") & ":Socket Error: Cannot Send Packet [SendToBrowser]")

                Else
                End If
            Else
                Main.WriteError_To_Listbox(SN & "-->" & Format(Now, "dd-MMM-yyy HH:mm ") & ":Connect Failed... [SendToBrowser]")
            End If

        Catch ex As Exception
            Main.WriteError_To_Listbox(SN & "-->" & Format(Now, "dd-MMM-yyy HH:mm ") & ":Error [SendToBrowser]" & ex.Message & "|" & ex.StackTrace)
        End Try
    End Sub
    ''' <summary>
    ''' Reads chkNewFW for MachID through Mydata. The first row's value is converted to Boolean, and
    ''' no matching row gives False.
    ''' </summary>
    Function GetMachNewFW(ByVal MachID As Integer, ByVal xMemDB As C_DataBase) As Boolean
        Dim ck_DbConn_Conn = New Mydata(ModulClass.adoConn, xMemDB.C_ConStr, "")
        Dim ds1 As New System.Data.DataSet

        ck_DbConn_Conn.GetDataset(ds1, "select chkNewFW from ZFM_Machine where MachID = " & MachID & "", "getnew", False)
        If ds1.Tables("getnew").Rows.Count > 0 Then
            GetMachNewFW = ds1.Tables("getnew").Rows(0)("chkNewFW")
        Else
            GetMachNewFW = False

        End If

    End Function
End Class
