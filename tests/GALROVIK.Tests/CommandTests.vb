Imports System.Net
Imports Microsoft.Win32

''' <summary>
''' Commands, command replies, photos, routing, daily upkeep and LINE notification. Polling is
''' behind the licence: C_LoadComman is called as getrequestProcess calls it.
''' </summary>
Public Class CommandTests
    ''' <summary>
    ''' Each content is inserted as an unsent command (CmdTransTime left null) for MachID with
    ''' User_id 0, and the ids come back in the order given. Contents must hold no single quote,
    ''' because they are pasted into the SQL literal.
    ''' </summary>
    Function Queue(ByVal Db As C_DataBase, ByVal MachID As Integer, ByVal ParamArray Contents() As String) As List(Of Long)
        Dim Ids As New List(Of Long)
        For Each Content As String In Contents
            Exec(Db.TDBName, "insert into ZFP_CommanManchine(MachID,CmdContent,User_id) values(" & MachID & ",'" & Content & "',0)")
            ' Reading max(Cmd_ID) straight after each insert gives that row's id only while
            ' nothing else inserts commands in between.
            Ids.Add(CLng(Scalar(Db.TDBName, "select max(Cmd_ID) from ZFP_CommanManchine")))
        Next
        Return Ids
    End Function

    ''' <summary>
    ''' A device's handshake, which adds it to ZFM_Machine; returns its MachID.
    ''' </summary>
    Function Handshake(ByVal Db As C_DataBase, ByVal SN As String) As Integer
        Analyse(Request("GET", "/iclock/cdata?SN=" & SN & "&options=all"))
        Return CInt(Scalar(Db.TDBName, "select MachID from ZFM_Machine where SN='" & SN & "'"))
    End Function

    ''' <summary>
    ''' A fresh loader is built on every call, and MaxSize 0 leaves its own MaxRetSize in place. The
    ''' loader is returned so that a test can read the flags the poll set, such as CkClear_Stamp and
    ''' ckReStamp.
    ''' </summary>
    Function Poll(ByVal Db As C_DataBase, ByVal MachID As Integer, Optional ByVal MaxSize As Double = 0) As C_LoadComman
        Dim Loader As New C_LoadComman(Main, Db)
        Loader.MachID = MachID.ToString()
        If MaxSize > 0 Then Loader.MaxRetSize = MaxSize
        Loader.LoadComman()
        Return Loader
    End Function

    <Fact>
    Public Sub PollingSendsUnsentCommandsOldestFirstAndStampsThem()
        Dim Db As C_DataBase = NewDatabase()
        Dim Ids As List(Of Long) = Queue(Db, 11, "DATA UPDATE USERINFO PIN=1", "DATA DELETE USERINFO PIN=2")
        Queue(Db, 12, "OTHER")
        Dim Loader As New C_LoadComman(Main, Db)
        Loader.MachID = "11"
        ' The expected batch holds only machine 11's commands, oldest first, each as
        ' "C:CM_ID<id>:<content>" ending in LF.
        Assert.Equal("C:CM_ID" & Ids(0) & ":DATA UPDATE USERINFO PIN=1" & vbLf & "C:CM_ID" & Ids(1) & ":DATA DELETE USERINFO PIN=2" & vbLf, Loader.LoadComman())
        Assert.Equal(0L, Scalar(Db.TDBName, "select count(*) from ZFP_CommanManchine where MachID=11 and CmdTransTime is null"))
        ' Once the first poll has stamped every command with CmdTransTime, a second poll finds
        ' nothing and returns an empty string.
        Assert.Equal("", Loader.LoadComman())
        ' Machine 12's command stays unsent, which shows that a poll takes only the commands of
        ' its own MachID.
        Assert.Equal(1L, Scalar(Db.TDBName, "select count(*) from ZFP_CommanManchine where MachID=12 and CmdTransTime is null"))
    End Sub

    <Fact>
    Public Sub PollingEndsTheBatchAtRestampRebootAndTheSizeCap()
        Dim Db As C_DataBase = NewDatabase()
        Dim Relog As List(Of Long) = Queue(Db, 21, "DATA A", "RELOG", "DATA B")
        Dim Loader As C_LoadComman = Poll(Db, 21)
        ' Three commands are queued for machine 21; the poll stops at RELOG and reports it through
        ' CkClear_Stamp and ckReStamp.
        Assert.True(Loader.CkClear_Stamp)
        Assert.Equal("RELOG", Loader.ckReStamp)
        Assert.Equal(1L, Scalar(Db.TDBName, "select count(*) from ZFP_CommanManchine where Cmd_ID=" & Relog(1) & " and CmdTransTime is not null"))
        ' RELOG itself is stamped and exactly one command stays unsent. With DATA A before it,
        ' that leaves DATA B as the one waiting.
        Assert.Equal(1L, Scalar(Db.TDBName, "select count(*) from ZFP_CommanManchine where MachID=21 and CmdTransTime is null"))

        Dim Reboot As List(Of Long) = Queue(Db, 22, "REBOOT", "DATA C")
        Poll(Db, 22)
        ' REBOOT also ends the batch: afterwards the only unsent command of machine 22 is DATA C.
        Assert.Equal(Reboot(1), CLng(Scalar(Db.TDBName, "select Cmd_ID from ZFP_CommanManchine where MachID=22 and CmdTransTime is null")))

        Dim Capped As List(Of Long) = Queue(Db, 23, "DATA 0123456789", "DATA 0123456789")
        ' Each line, "C:CM_ID<id>:DATA 0123456789" plus LF, is at least 25 characters, which is
        ' over the cap of 20. The first command is still sent, and only the second waits, so a
        ' batch takes at least one command even past the cap.
        Poll(Db, 23, 20)
        Assert.Equal(Capped(1), CLng(Scalar(Db.TDBName, "select Cmd_ID from ZFP_CommanManchine where MachID=23 and CmdTransTime is null")))
    End Sub

    <Fact>
    Public Sub UnlicensedDevicePollGetsOkAndNothingIsSent()
        Dim Db As C_DataBase = NewDatabase()
        Dim SN As String = NewSerial()
        Dim MachID As Integer = Handshake(Db, SN)
        Queue(Db, MachID, "DATA X")
        ' The handshake puts the device in ZFM_Machine but not in C_Machine's licensed cache, so
        ' its poll gets a bare "OK" body after the headers and the queued DATA X stays unsent.
        Assert.EndsWith(vbCrLf & vbCrLf & "OK", Analyse(Request("GET", "/iclock/getrequest?SN=" & SN)))
        Assert.Equal(1L, Scalar(Db.TDBName, "select count(*) from ZFP_CommanManchine where CmdTransTime is null"))
    End Sub

    ''' <summary>
    ''' A handshaken device put into C_Machine's cache of licensed devices as ProcessCheckMachine
    ''' leaves one that passed the licence check, which itself stays as it is.
    ''' </summary>
    Function Licensed(ByVal Db As C_DataBase, ByVal SN As String) As C_Machine
        Dim Device As New C_Machine(Main)
        Device.MachID = Handshake(Db, SN).ToString()
        Device.IsValidate = True
        Device.LastTime = Now : Device.TimeCheckInfo = Now : Device.TimeCheckRETime = Now
        ' GetField returns Nothing if the private shared Mem field is renamed or made an instance
        ' field, and the call then fails with a NullReferenceException.
        Dim Mem As Dictionary(Of String, C_Machine) = GetType(C_Machine).GetField("Mem", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).GetValue(Nothing)
        Mem(SN) = Device
        Return Device
    End Function

    <Fact>
    Public Sub LicensedDeviceGetsInfoOnItsFirstIdlePollAndItsStampsClearedAfterACheck()
        Dim Db As C_DataBase = NewDatabase()
        Dim SN As String = NewSerial()
        Dim Device As C_Machine = Licensed(Db, SN)
        Device.ATTLOGStamp = "500" : Device.OPERLOGStamp = "600"
        Dim GetRequest As String = Request("GET", "/iclock/getrequest?SN=" & SN)
        ' The first idle poll of a licensed device gets an INFO command with id 0, which does not
        ' come from ZFP_CommanManchine. The next idle poll gets "OK".
        Assert.EndsWith(vbCrLf & vbCrLf & "C:CM_ID0:INFO" & vbLf, Analyse(GetRequest))
        Assert.EndsWith(vbCrLf & vbCrLf & "OK", Analyse(GetRequest))
        Dim Relog As List(Of Long) = Queue(Db, CInt(Device.MachID), "RELOG")
        ' A queued RELOG reaches the device as CHECK under its own Cmd_ID.
        Assert.EndsWith(vbCrLf & vbCrLf & "C:CM_ID" & Relog(0) & ":CHECK" & vbLf, Analyse(GetRequest))
        ' After the CHECK, the handshake reports the attendance stamp empty and OpStamp as 1, not
        ' the cached 500 and 600.
        Assert.Contains("Stamp=" & vbCrLf & "OpStamp=1" & vbCrLf, Analyse(Request("GET", "/iclock/cdata?SN=" & SN & "&options=all")))
    End Sub

    <Fact>
    Public Sub LicensedDeviceStampsAreWrittenBackAfterAMinute()
        Dim Db As C_DataBase = NewDatabase()
        Dim SN As String = NewSerial()
        Dim Device As C_Machine = Licensed(Db, SN)
        Device.ATTLOGStamp = "500" : Device.OPERLOGStamp = "600" : Device.PHOTOStamp = "700" : Device.USERINFOStamp = "800"
        ' The cached LastTime is two minutes old and the stored Last_Time a day old. One poll
        ' should then write all four cached stamps into ZFM_Machine and refresh Last_Time to
        ' within the last minute.
        Device.LastTime = Now.AddMinutes(-2)
        Exec(Db.TDBName, "update ZFM_Machine set Last_Time=DATEADD(day,-1,getdate()) where SN='" & SN & "'")
        Analyse(Request("GET", "/iclock/getrequest?SN=" & SN))
        Dim Row As DataRow = Rows(Db.TDBName, "select * from ZFM_Machine where SN='" & SN & "'").Rows(0)
        Assert.Equal(New String() {"500", "600", "700", "800"}, New String() {Row("ATTLOGStamp"), Row("OPERLOGStamp"), Row("PHOTOStamp"), Row("USERINFOStamp")})
        Assert.True(CDate(Row("Last_Time")) > Now.AddMinutes(-1))
    End Sub

    <Fact>
    Public Sub CommandRepliesAreSavedAndInfoUpdatesTheMachine()
        Dim Db As C_DataBase = NewDatabase()
        Main.CreateTable(Db.C_ConStr)
        Dim SN As String = NewSerial()
        Dim MachID As Integer = Handshake(Db, SN)
        Dim Ids As List(Of Long) = Queue(Db, MachID, "DATA UPDATE USERINFO PIN=1", "INFO")
        ' Return=-1 is stored as the text "-1" in CmdReturn, and CmdOverTime is set when the reply
        ' arrives.
        Assert.EndsWith("OK", Analyse(Request("POST", "/iclock/devicecmd?SN=" & SN, "ID=CM_ID" & Ids(0) & "&Return=-1&CMD=DATA" & vbLf)))
        Dim Reply As DataRow = Rows(Db.TDBName, "select CmdReturn, CmdOverTime from ZFP_CommanManchine where Cmd_ID=" & Ids(0)).Rows(0)
        Assert.Equal("-1", Reply("CmdReturn"))
        Assert.False(IsDBNull(Reply("CmdOverTime")))
        ' Each line after the CMD line of an INFO reply is a key=value fact about the device, the
        ' first one marked with "~". The asserts below check only FWVersion, UserCount,
        ' TransactionCount, FaceCount and IPAddress, with the counts stored as integers.
        Analyse(Request("POST", "/iclock/devicecmd?SN=" & SN, "ID=CM_ID" & Ids(1) & "&Return=0&CMD=INFO" & vbLf & "~DeviceName=F18" & vbLf & "FWVersion=Ver 6.60" & vbLf & "UserCount=12" & vbLf & "FPCount=20" & vbLf & "TransactionCount=345" & vbLf & "IPAddress=127.0.0.2" & vbLf & "FaceCount=4" & vbLf))
        Dim Info As DataRow = Rows(Db.TDBName, "select * from ZFM_Machine where MachID=" & MachID).Rows(0)
        Assert.Equal("Ver 6.60", Info("FWVersion"))
        Assert.Equal(12, Info("UserCount"))
        Assert.Equal(345, Info("TransactionCount"))
        Assert.Equal(4, Info("FaceCount"))
        Assert.Equal("127.0.0.2", Info("IPAddress"))
        Assert.Equal("0", Scalar(Db.TDBName, "select CmdReturn from ZFP_CommanManchine where Cmd_ID=" & Ids(1)))
    End Sub

    <Fact>
    Public Sub ClearPhotoReplyQueuesAReboot()
        Dim Db As C_DataBase = NewDatabase()
        Dim SN As String = NewSerial()
        Dim MachID As Integer = Handshake(Db, SN)
        Dim Ids As List(Of Long) = Queue(Db, MachID, "CLEAR_PHOTO")
        Analyse(Request("POST", "/iclock/devicecmd?SN=" & SN, "ID=CM_ID" & Ids(0) & "&Return=0&CMD=CLEAR_PHOTO" & vbLf))
        ' A successful CLEAR_PHOTO reply must queue exactly one REBOOT for the same machine.
        Assert.Equal(1L, Scalar(Db.TDBName, "select count(*) from ZFP_CommanManchine where MachID=" & MachID & " and CmdContent='REBOOT'"))
    End Sub

    Function Photo(ByVal SN As String, ByVal Name As String) As Byte()
        ' The header body ends in a NUL character, and the four raw bytes appended after it match
        ' its size=4. The request is turned into bytes as ASCII, so it must hold only ASCII text.
        Dim Head() As Byte = Text.Encoding.ASCII.GetBytes(Request("POST", "/iclock/fdata?SN=" & SN & "&table=ATTPHOTO&Stamp=123", "PIN=" & Name & vbLf & "SN=" & SN & vbLf & "size=4" & vbLf & "CMD=uploadphoto" & ChrW(0)))
        Return Head.Concat(New Byte() {&HFF, &HD8, &HFF, &HE0}).ToArray()
    End Function

    <Fact>
    Public Sub PhotoIsWrittenUnderPathServerAndRecorded()
        Dim Folder As String = IO.Path.Combine(IO.Path.GetTempPath(), Unique("photos"))
        Dim Db As C_DataBase = NewDatabase("insert into ZFM_ConfigServer(id,Path_server) values(1,'" & Folder & "')")
        Dim SN As String = NewSerial()
        ' The name "20261216083000-15.jpg" splits into the date 2026-12-16, the time 08:30:00 and
        ' the person 15.
        Assert.EndsWith("OK", Analyse(Photo(SN, "20261216083000-15.jpg")))
        ' The file goes under Path_server, then the serial, then year, then month and day, and
        ' keeps the time-and-person part as its name.
        Dim Saved As String = IO.Path.Combine(Folder, SN, "2026", "1216", "083000-15.jpg")
        Assert.Equal(New Byte() {&HFF, &HD8, &HFF, &HE0}, IO.File.ReadAllBytes(Saved))
        Dim Row As DataRow = Rows(Db.TDBName, "select * from ZFP_ShowPhoto where SN='" & SN & "'").Rows(0)
        Assert.Equal(New Date(2026, 12, 16, 8, 30, 0), Row("DateI"))
        ' PersonCardID comes back as a Decimal, so the expected value is 15D.
        Assert.Equal(15D, Row("PersonCardID"))
        ' PathFile is stored relative to Path_server, with forward slashes and a leading slash.
        Assert.Equal("/" & SN & "/2026/1216/083000-15.jpg", Row("PathFile"))

        ' A name whose ".." segments climb out of the folder must not be written there and must
        ' add no ZFP_ShowPhoto row, so the count stays at 1 and the log shows "Invalid image
        ' name".
        Analyse(Photo(SN, "20261216/../../../../escape-1.jpg"))
        Assert.False(IO.File.Exists(IO.Path.Combine(Folder, "escape-1.jpg")))
        Assert.Equal(1L, Scalar(Db.TDBName, "select count(*) from ZFP_ShowPhoto"))
        Assert.Contains("Invalid image name", ListText())
    End Sub

    <Fact>
    Public Sub PhotoWithoutPathServerIsNotStored()
        Dim Db As C_DataBase = NewDatabase()
        Analyse(Photo(NewSerial(), "20261216083000-15.jpg"))
        ' Without a Path_server setting no ZFP_ShowPhoto row is made.
        Assert.Equal(0L, Scalar(Db.TDBName, "select count(*) from ZFP_ShowPhoto"))
    End Sub

    <Fact>
    Public Sub EachSerialIsRoutedToItsRegisteredDatabase()
        SaveSettings(Unique("Route"))
        LoadRegisty()
        Dim Dbs() As String = {Unique("RouteA"), Unique("RouteB")}
        Dim Serials() As String = {NewSerial(), NewSerial()}
        For i As Integer = 0 To 1
            ' Each serial is registered in REG_Machine against its own database on the test SQL
            ' endpoint.
            Exec("MicrosoftDataBase", "insert into REG_Machine(SN,TDBName,ServerName,UserID,PWD,Status) values('" & Serials(i) & "','" & Dbs(i) & "','127.0.0.1," & SqlPort & "','sa','" & SqlPassword & "',1)")
        Next
        Try
            ' The known databases are forgotten before LoadDBOnServer, so that it reads the new
            ' registrations instead of any kept from earlier tests.
            ForgetDatabases()
            Main.LoadDBOnServer()
            Dim Lookup As New C_Server
            Lookup.CheckMachineREG(Serials(0))
            Lookup.CheckMachineREG(Serials(1))
            For i As Integer = 0 To 1
                Assert.Contains("GET OPTION FROM: " & Serials(i), Analyse(Request("GET", "/iclock/cdata?SN=" & Serials(i) & "&options=all")))
                Assert.Equal(1L, Scalar(Dbs(i), "select count(*) from ZFM_Machine where SN='" & Serials(i) & "'"))
                ' A handshake adds the device only to its own registered database and never to the
                ' other one.
                Assert.Equal(0L, Scalar(Dbs(1 - i), "select count(*) from ZFM_Machine where SN='" & Serials(i) & "'"))
            Next
            Dim Unknown As String = NewSerial()
            ' An unregistered serial still gets "OK", and the logged text names it.
            Assert.EndsWith(vbCrLf & vbCrLf & "OK", Analyse(Request("GET", "/iclock/cdata?SN=" & Unknown & "&options=all")))
            Assert.Contains(Unknown & "--> ไม่มีในระบบ", ListText())
        Finally
            ' The registrations are removed and the databases forgotten again, so that these rows
            ' do not route serials in later tests.
            Exec("MicrosoftDataBase", "delete from REG_Machine")
            ForgetDatabases()
        End Try
    End Sub

    <Fact>
    Public Sub DailyUpkeepPurgesAndCutsCommandsAndQueuesReboots()
        Dim Db As C_DataBase = NewDatabase()
        ' Four rows: a sent command four months old, an unsent one three days old, an unsent one
        ' from now, and a sent "DATA USER PIN=1 Valid=1" from now.
        Exec(Db.TDBName, "insert into ZFP_CommanManchine(MachID,CmdContent,CmdCommitTime,CmdTransTime) values" &
             "(1,'OLD',DATEADD(month,-4,getdate()),DATEADD(month,-4,getdate()))," &
             "(1,'UNSENT OLD',DATEADD(day,-3,getdate()),NULL)," &
             "(1,'UNSENT NEW',getdate(),NULL)," &
             "(1,'DATA USER PIN=1 Valid=1',getdate(),getdate())")
        Exec(Db.TDBName, "insert into ZFM_Machine(SN,MachName) values('M1','M1'),('M2','M2')")
        Main.Del_DatabyDatabase(Db)
        Main.ReBootAuto(Db)
        Dim Left As DataTable = Rows(Db.TDBName, "select CmdContent from ZFP_CommanManchine where CmdContent<>'REBOOT' order by Cmd_ID")
        ' After upkeep the two old rows are gone, the new unsent one is kept, and the sent DATA
        ' USER command is cut to "DATA USER PIN=1 " with its trailing space.
        Assert.Equal(New String() {"UNSENT NEW", "DATA USER PIN=1 "}, Left.Rows.Cast(Of DataRow).Select(Function(r) CStr(r(0))).ToArray())
        ' ReBootAuto should queue a REBOOT with User_id 0 for each of the two machines M1 and M2,
        ' which makes two distinct MachIDs.
        Assert.Equal(2L, Scalar(Db.TDBName, "select count(distinct MachID) from ZFP_CommanManchine where CmdContent='REBOOT' and User_id=0"))
    End Sub

    <Fact>
    Public Sub NewPunchIsSentToThePersonsLineToken()
        Dim Port As Integer = FreePort()
        Dim Listener As New HttpListener
        Listener.Prefixes.Add("http://127.0.0.1:" & Port & "/")
        Listener.Start()
        Dim Received As String = Nothing
        ' The listener stands in for the notify endpoint. It answers exactly two requests and adds
        ' the Authorization header and the URL-decoded body of each as one line of Received.
        Dim Server As New Threading.Thread(Sub()
                                               Try
                                                   For Each Turn As Integer In {1, 2}
                                                       Dim Context As HttpListenerContext = Listener.GetContext()
                                                       Received &= Context.Request.Headers("Authorization") & "|" & WebUtility.UrlDecode(New IO.StreamReader(Context.Request.InputStream, Encoding.UTF8).ReadToEnd()) & vbLf
                                                       Dim Answer() As Byte = Encoding.UTF8.GetBytes("{""status"":200,""message"":""ok""}")
                                                       Context.Response.OutputStream.Write(Answer, 0, Answer.Length)
                                                       Context.Response.Close()
                                                   Next
                                               Catch ex As HttpListenerException
                                               End Try
                                           End Sub)
        Server.Start()
        Try
            Dim LineDb As String = Unique("LineDb")
            Exec(LineDb, "insert into TGA_ConfigNotify(CompanyID,TigerDataBase) values(1,'R'); insert into TGA_LineNotifyID(VB6_ID_Card,UID,CK_SendFinger) values('00123','token-123',1)")
            ' Writing a key under LocalMachine needs write access to that hive, so the test must
            ' run with those rights.
            Dim Key As RegistryKey = Registry.LocalMachine.CreateSubKey("Software\Tiger\LineNotify")
            Key.SetValue("ServerName", "127.0.0.1," & SqlPort) : Key.SetValue("DatabaseName", LineDb)
            Key.SetValue("UserID", SqlUser) : Key.SetValue("Password", SqlPassword)
            Key.SetValue("NotifyURL", "http://127.0.0.1:" & Port & "/api/notify")
            Dim Db As C_DataBase = NewDatabase("insert into ZFM_ConfigServer(id,Ck_LineNotify) values(1,1)")
            Assert.True(Db.Ck_LineNotify)
            ' By this point the stored card code is "123", without its leading zeros, so the punch
            ' for PIN 123 below is expected to match it.
            Assert.Equal("123", Scalar(LineDb, "select VB6_ID_Card from TGA_LineNotifyID"))
            Dim Handler As New C_attlog(Main, Db)
            Handler.SN = "LINE" : Handler.MachID = "1" : Handler.MachName = "Front door"
            ' One tab-separated ATTLOG line: PIN, a time two minutes ahead of now, then the two
            ' status fields.
            Handler.attlog_Process(Request("POST", "/iclock/cdata?SN=LINE&table=ATTLOG&Stamp=1", "123" & vbTab & Now.AddMinutes(2).ToString("yyyy-MM-dd HH:mm:ss") & vbTab & "0" & vbTab & "1" & vbLf))
            ' Received is filled on the listener thread, so the test waits for the first request
            ' before checking it.
            WaitFor(Function() Received IsNot Nothing)
            Assert.StartsWith("Bearer token-123|message=", Received)
            Assert.Contains("Front door", Received)
            ' A person added after the start, whose code keeps its leading zero, is looked up when
            ' the punch comes.
            Exec(LineDb, "insert into TGA_LineNotifyID(VB6_ID_Card,UID,CK_SendFinger) values('0456','token-456',1)")
            Handler.attlog_Process(Request("POST", "/iclock/cdata?SN=LINE&table=ATTLOG&Stamp=2", "0456" & vbTab & Now.AddMinutes(2).ToString("yyyy-MM-dd HH:mm:ss") & vbTab & "0" & vbTab & "1" & vbLf))
            ' The second notification must arrive within ten seconds; the thread ends after its
            ' second turn, which lets Join return True.
            Assert.True(Server.Join(10000))
            Assert.Contains(vbLf & "Bearer token-456|message=", Received)
        Finally
            Listener.Close()
        End Try
    End Sub
End Class
