''' <summary>
''' Device uploads. The jobs behind the licence begin behind it: the handler class is called as
''' Client_Tcp.cdataProcess calls it, with the C_DataBase that CheckDataBase returns.
''' </summary>
Public Class DeviceTests
    ''' <summary>
    ''' Returns attlog_Process's result. The body holds tab-separated lines of PIN, time, status,
    ''' verify mode and work code, and possibly more fields. The default SN "ATT" is shared by tests
    ''' that don't look at rows keyed by SN.
    ''' </summary>
    Function AttLog(ByVal Db As C_DataBase, ByVal Body As String, Optional ByVal SN As String = "ATT") As Boolean
        Dim Handler As New C_attlog(Main, Db)
        Handler.SN = SN : Handler.MachID = "1" : Handler.MachName = "Front door"
        Return Handler.attlog_Process(Request("POST", "/iclock/cdata?SN=" & SN & "&table=ATTLOG&Stamp=9999", Body))
    End Function

    <Fact>
    Public Sub HandshakeAddsTheDeviceAndAnswersWithItsStamps()
        Dim Db As C_DataBase = NewDatabase()
        Dim SN As String = NewSerial()
        ' The first options=all handshake from an unknown serial must insert a ZFM_Machine row
        ' whose MachName is the serial and whose SN_Code is empty. The reply carries an empty
        ' Stamp because no stamp is stored yet.
        Dim Reply As String = Analyse(Request("GET", "/iclock/cdata?SN=" & SN & "&options=all&pushver=2.4.1"))
        Assert.Contains("200 OK", Reply)
        Assert.Contains("GET OPTION FROM: " & SN & vbCrLf & "Stamp=" & vbCrLf, Reply)
        Assert.Equal(1L, Scalar(Db.TDBName, "select count(*) from ZFM_Machine where SN='" & SN & "' and MachName='" & SN & "' and SN_Code=''"))
        ' Stamps written straight into the row must come back on the next handshake in the order
        ' Stamp, OpStamp, PhotoStamp, each on its own CRLF line.
        Exec(Db.TDBName, "update ZFM_Machine set ATTLOGStamp='500', OPERLOGStamp='600', PHOTOStamp='700' where SN='" & SN & "'")
        Reply = Analyse(Request("GET", "/iclock/cdata?SN=" & SN & "&options=all"))
        Assert.Contains("Stamp=500" & vbCrLf & "OpStamp=600" & vbCrLf & "PhotoStamp=700", Reply)
        ' The repeat handshake finds the existing row, so the count stays at one instead of
        ' gaining a duplicate.
        Assert.Equal(1L, Scalar(Db.TDBName, "select count(*) from ZFM_Machine where SN='" & SN & "'"))
    End Sub

    <Fact>
    Public Sub HandshakeWhoseMachineRowCannotBeAddedIsAnsweredAndLogged()
        Dim Db As C_DataBase = NewDatabase()
        ' Replacing the table with a plain view keeps reads working. Inserting a new machine row
        ' fails, since SQLite cannot write to a view that has no triggers.
        Exec(Db.TDBName, "alter table ZFM_Machine rename to ZFM_Machine_Rows; create view ZFM_Machine as select * from ZFM_Machine_Rows")
        Dim SN As String = NewSerial()
        Dim Reply As String = Nothing
        ' The handshake runs on a background thread, so the test process can still exit if the
        ' request never returns. WaitFor waits for the thread to end before Reply is read.
        Dim Device As New Threading.Thread(Sub() Reply = Analyse(Request("GET", "/iclock/cdata?SN=" & SN & "&options=all")))
        Device.IsBackground = True
        Device.Start()
        WaitFor(Function() Not Device.IsAlive)
        ' Even though the insert failed, the device still gets its options reply. The failure
        ' shows in the display list under the serial with the "Manchine:IN:" tag.
        Assert.Contains("GET OPTION FROM: " & SN, Reply)
        Assert.Contains(SN & "-->Manchine:IN:", ListText())
    End Sub

    <Fact>
    Public Sub UnlicensedDeviceUploadIsAnsweredOkAndStoredNowhere()
        Dim Db As C_DataBase = NewDatabase()
        ' One valid punch line. If it were stored, ZFP_TimeInOut would hold a row at the end.
        Dim Body As String = "1" & vbTab & "2026-12-16 08:15:10" & vbTab & "0" & vbTab & "1" & vbTab & "0" & vbTab & "0" & vbTab & "0" & vbLf
        ' An empty SN_Code and a sixteen-character code must both lead the server to accept the
        ' upload without storing it.
        For Each Code As String In New String() {"", "0123456789ABCDEF"}
            Dim SN As String = NewSerial()
            ' The handshake creates the machine row first, so the update below has a row to
            ' change.
            Analyse(Request("GET", "/iclock/cdata?SN=" & SN & "&options=all"))
            Exec(Db.TDBName, "update ZFM_Machine set SN_Code='" & Code & "' where SN='" & SN & "'")
            Dim Reply As String = Analyse(Request("POST", "/iclock/cdata?SN=" & SN & "&table=ATTLOG&Stamp=9999", Body))
            ' The reply still ends with an OK body after the blank line that closes the headers,
            ' so the upload is acknowledged although nothing is kept.
            Assert.EndsWith(vbCrLf & vbCrLf & "OK", Reply)
        Next
        ' Counting once after the loop covers both codes.
        Assert.Equal(0L, Scalar(Db.TDBName, "select count(*) from ZFP_TimeInOut"))
    End Sub

    <Fact>
    Public Sub AttendanceIsStoredWithStatusAndDuplicatesDropped()
        Dim Db As C_DataBase = NewDatabase()
        ' Four lines. PIN 1 punches twice within one minute. PIN 2 has status 1, verify mode 15
        ' and work code 7. PIN 3 has status 5 and only four fields.
        Dim Body As String = "1" & vbTab & "2026-12-16 08:15:10" & vbTab & "0" & vbTab & "1" & vbTab & "0" & vbTab & "0" & vbTab & "0" & vbLf &
                             "1" & vbTab & "2026-12-16 08:15:50" & vbTab & "0" & vbTab & "1" & vbTab & "0" & vbTab & "0" & vbTab & "0" & vbLf &
                             "2" & vbTab & "2026-12-16 17:30:00" & vbTab & "1" & vbTab & "15" & vbTab & "7" & vbTab & "0" & vbTab & "0" & vbLf &
                             "3" & vbTab & "2026-12-16 17:31:00" & vbTab & "5" & vbTab & "1" & vbLf
        Assert.True(AttLog(Db, Body))
        ' Seconds are cut from the stored time, so 08:15:10 and 08:15:50 both become 08:15:00. The
        ' second punch of PIN 1 is dropped as a duplicate, which leaves three rows.
        Dim Stored As DataTable = Rows(Db.TDBName, "select PersonCardID, MachID, TimeInout, InOutMode, VerifyMode, WorkCode from ZFP_TimeInOut order by PersonCardID")
        Assert.Equal(3, Stored.Rows.Count)
        Assert.Equal(New Date(2026, 12, 16, 8, 15, 0), Stored.Rows(0)("TimeInout"))
        ' Under the default case, status 0 is stored as "I", 1 as "O" and 5 as "-".
        Assert.Equal("I", Stored.Rows(0)("InOutMode"))
        Assert.Equal("O", Stored.Rows(1)("InOutMode"))
        Assert.Equal(15, Stored.Rows(1)("VerifyMode"))
        Assert.Equal("7", Stored.Rows(1)("WorkCode"))
        Assert.Equal("-", Stored.Rows(2)("InOutMode"))
        ' Sending the same batch again adds no rows, because every line matches a stored row.
        Assert.True(AttLog(Db, Body))
        Assert.Equal(3L, Scalar(Db.TDBName, "select count(*) from ZFP_TimeInOut"))
    End Sub

    <Fact>
    Public Sub AttendanceStatusAndSecondsFollowTheCase()
        ' One line with status 2 and seconds 10. It is run once per case value against a fresh
        ' database seeded with that ZFM_Case row.
        Dim Line As String = "1" & vbTab & "2026-12-16 08:15:10" & vbTab & "2" & vbTab & "1" & vbLf
        ' Case 4 stores the status as "2", case 9 stores "03" and case 13 stores "-". Only case 13
        ' keeps the seconds, so its time ends in 10 and the others end in 0.
        Dim Expected As New Dictionary(Of Integer, String) From {{4, "2"}, {9, "03"}, {13, "-"}}
        For Each Pair As KeyValuePair(Of Integer, String) In Expected
            Dim Db As C_DataBase = NewDatabase("insert into ZFM_Case(Tcase) values(" & Pair.Key & ")")
            Assert.True(AttLog(Db, Line))
            Dim Row As DataRow = Rows(Db.TDBName, "select InOutMode, TimeInout from ZFP_TimeInOut").Rows(0)
            Assert.Equal(Pair.Value, Row("InOutMode"))
            Assert.Equal(If(Pair.Key = 13, 10, 0), CDate(Row("TimeInout")).Second)
        Next
    End Sub

    <Fact>
    Public Sub CaseTwentyThreeAlsoStoresEveryPunchInTimeAll()
        Dim Db As C_DataBase = NewDatabase("insert into ZFM_Case(Tcase) values(23)")
        Dim Body As String = "1" & vbTab & "2026-12-16 08:15:10" & vbTab & "0" & vbTab & "1" & vbLf &
                             "1" & vbTab & "2026-12-16 08:15:50" & vbTab & "0" & vbTab & "1" & vbLf
        Assert.True(AttLog(Db, Body, "ATT23"))
        ' Under case 23 the two punches in one minute still collapse to one ZFP_TimeInOut row.
        ' ZFP_TimeAll keeps both, tagged with the SN passed to AttLog.
        Assert.Equal(1L, Scalar(Db.TDBName, "select count(*) from ZFP_TimeInOut"))
        Assert.Equal(2L, Scalar(Db.TDBName, "select count(*) from ZFP_TimeAll where SN='ATT23'"))
    End Sub

    <Fact>
    Public Sub FailedAttendanceInsertReturnsFalseAndRetimestampIsQueuedOnce()
        Dim Db As C_DataBase = NewDatabase()
        ' Without ZFP_TimeInOut the insert fails, and attlog_Process must return False.
        Exec(Db.TDBName, "drop table ZFP_TimeInOut")
        Assert.False(AttLog(Db, "1" & vbTab & "2026-12-16 08:15:10" & vbTab & "0" & vbTab & "1" & vbLf))
        Dim Machine As New C_Machine(Main)
        ' RETIMESTAMP is called twice for machine 7, but only one pending command (CmdTransTime
        ' still null) may exist. The second call must therefore add nothing.
        Machine.RETIMESTAMP(7, Db)
        Machine.RETIMESTAMP(7, Db)
        Assert.Equal(1L, Scalar(Db.TDBName, "select count(*) from ZFP_CommanManchine where MachID=7 and CmdContent='RETIMESTAMP' and CmdTransTime is null"))
    End Sub

    <Fact>
    Public Sub BadAttendanceLineIsLoggedWrittenToErrorFileAndStopsTheBatch()
        Dim Db As C_DataBase = NewDatabase()
        Dim SN As String = Unique("BAD")
        ' The middle line has an unparseable time between two good lines.
        Dim Body As String = "1" & vbTab & "2026-12-16 08:15:10" & vbTab & "0" & vbTab & "1" & vbLf &
                             "2" & vbTab & "not a time" & vbTab & "0" & vbTab & "1" & vbLf &
                             "3" & vbTab & "2026-12-16 09:15:10" & vbTab & "0" & vbTab & "1" & vbLf
        Assert.True(AttLog(Db, Body, SN))
        ' Only the first line is stored, because processing stops at the bad line and the third
        ' line is never reached.
        Assert.Equal(1L, Scalar(Db.TDBName, "select count(*) from ZFP_TimeInOut"))
        Assert.Contains(SN & "-->attlog:Savelog:", ListText())
        ' The batch is also written to a file under ErrorFile beside the executable, whose name
        ' ends in ErrorAttLog plus the serial. The unique serial lets exactly one file match.
        Dim Files() As String = IO.Directory.GetFiles(IO.Path.Combine(Application.StartupPath, "ErrorFile"), "*ErrorAttLog" & SN & ".txt")
        Assert.Single(Files)
        Assert.Contains("not a time", IO.File.ReadAllText(Files(0)))
    End Sub

    ''' <summary>
    ''' Posts an OPERLOG body to C_oplog as machine 3 and returns oplog's result. NewFW sets
    ''' chkNewFW, which decides how the Card field is stored.
    ''' </summary>
    Function OpLog(ByVal Db As C_DataBase, ByVal Body As String, Optional ByVal NewFW As Boolean = False) As Boolean
        Dim Handler As New C_oplog(Main, Db)
        Handler.SN = "OPS" : Handler.MachID = "3" : Handler.chkNewFW = NewFW
        Return Handler.oplog(Request("POST", "/iclock/cdata?SN=OPS&table=OPERLOG&Stamp=1", Body))
    End Function

    ''' <summary>
    ''' A USER line carrying a card given as four hex bytes in brackets.
    ''' </summary>
    Shared ReadOnly UserLine As String = "USER PIN=12" & vbTab & "Name=Somchai" & vbTab & "Pri=0" & vbTab & "Passwd=99" & vbTab & "Card=[1E2D3C00]" & vbTab & "Grp=1" & vbTab & "TZ=0000000000000000"

    <Fact>
    Public Sub OperationLogStoresOplogUsersFingersAndFaces()
        Dim Db As C_DataBase = NewDatabase()
        ' One upload mixes an OPLOG line (type 4 at 08:00:00), a USER line, an FP line and a FACE
        ' line. Each must land in its own table.
        Dim Body As String = "OPLOG 4" & vbTab & "0" & vbTab & "2026-12-16 08:00:00" & vbTab & "0" & vbTab & "0" & vbTab & "0" & vbTab & "0" & vbLf &
                             UserLine & vbLf &
                             "FP PIN=12" & vbTab & "FID=6" & vbTab & "Size=4" & vbTab & "Valid=1" & vbTab & "TMP=ABCD" & vbLf &
                             "FACE PIN=12" & vbTab & "FID=0" & vbTab & "SIZE=3" & vbTab & "VALID=1" & vbTab & "TMP=XYZ" & vbLf
        Assert.True(OpLog(Db, Body))
        Assert.Equal(1L, Scalar(Db.TDBName, "select count(*) from ZFP_OpLogManchine where MachID=3 and OptypeID=4 and OPTime='2026-12-16 08:00:00'"))
        Dim Person As DataRow = Rows(Db.TDBName, "select * from ZFP_Person").Rows(0)
        Assert.Equal("Somchai", Person("FnameE"))
        ' PersonCode is the PIN formatted with the default format "00000", so 12 becomes "00012".
        Assert.Equal("00012", Person("PersonCode"))
        ' Without new firmware, the card bytes are read in reverse order as one hex number: 00 3C
        ' 2D 1E is 0x3C2D1E, which is 3943710.
        Assert.Equal("3943710", Person("CardProx"))
        Assert.Equal(1L, Scalar(Db.TDBName, "select count(*) from ZFP_Person_Machine where PersonCardID=12 and MachID=3"))
        ' FID 6 is stored with fingerNo 9. The face line keeps FID 0 and its template text.
        Assert.Equal(9, Scalar(Db.TDBName, "select fingerNo from ZFP_PersonFinger where PersonCardID=12 and fingerID=6"))
        Assert.Equal("XYZ", Scalar(Db.TDBName, "select Template from ZFP_PersonFace where PersonCardID=12 and FID=0"))
    End Sub

    <Fact>
    Public Sub OperationLogKeepsTheCardNumberForNewFirmware()
        Dim Db As C_DataBase = NewDatabase()
        ' With chkNewFW True, the bracketed hex is stored as it stands, without the conversion
        ' shown above.
        Assert.True(OpLog(Db, UserLine & vbLf, True))
        Assert.Equal("1E2D3C00", Scalar(Db.TDBName, "select CardProx from ZFP_Person"))
    End Sub

    <Fact>
    Public Sub UserInfoIsStoredInPersonAndPersonMachine()
        Dim Db As C_DataBase = NewDatabase()
        Dim Handler As New C_user(Main, Db)
        Handler.SN = "USR" : Handler.MachID = "4" : Handler.chkNewFW = False
        ' The second user has PIN 13 and an empty Card field.
        Handler.usinlog(Request("POST", "/iclock/cdata?SN=USR&table=USERINFO&Stamp=1", UserLine & vbLf & UserLine.Replace("PIN=12", "PIN=13").Replace("[1E2D3C00]", "") & vbLf))
        Dim People As DataTable = Rows(Db.TDBName, "select PersonID, FnameE, CardProx from ZFP_Person order by PersonID")
        Assert.Equal(2, People.Rows.Count)
        Assert.Equal("Somchai", People.Rows(0)("FnameE"))
        ' The card is converted as in OPERLOG, 1E2D3C00 giving 3943710, and an empty card stays an
        ' empty string.
        Assert.Equal("3943710", People.Rows(0)("CardProx"))
        Assert.Equal("", People.Rows(1)("CardProx"))
        ' Both users are also linked to machine 4.
        Assert.Equal(2L, Scalar(Db.TDBName, "select count(*) from ZFP_Person_Machine where MachID=4"))
    End Sub

    <Fact>
    Public Sub FingerTemplatesMapFidToFingerNumber()
        Dim Db As C_DataBase = NewDatabase()
        Dim Handler As New C_enfplog(Main, Db)
        Handler.SN = "FPS" : Handler.MachID = "5"
        Dim Body As String = "FP PIN=7" & vbTab & "FID=2" & vbTab & "Size=4" & vbTab & "Valid=1" & vbTab & "TMP=T2" & vbLf &
                             "FP PIN=7" & vbTab & "FID=7" & vbTab & "Size=4" & vbTab & "Valid=1" & vbTab & "TMP=T7" & vbLf
        ' The second upload repeats both fingers with a new template for FID 2. The checks below
        ' show it replaces the stored row instead of adding one.
        Handler.enfplog_Process(Request("POST", "/iclock/cdata?SN=FPS&table=FINGERTMP&Stamp=1", Body))
        Handler.enfplog_Process(Request("POST", "/iclock/cdata?SN=FPS&table=FINGERTMP&Stamp=1", Body.Replace("TMP=T2", "TMP=NEW")))
        Dim Fingers As DataTable = Rows(Db.TDBName, "select fingerID, fingerNo, Template from ZFP_PersonFinger where PersonCardID=7 order by fingerID")
        Assert.Equal(2, Fingers.Rows.Count)
        ' FID 2 maps to fingerNo 3, and FID 7 maps to 8.
        Assert.Equal(3, Fingers.Rows(0)("fingerNo"))
        Assert.Equal("NEW", Fingers.Rows(0)("Template"))
        Assert.Equal(8, Fingers.Rows(1)("fingerNo"))
    End Sub

    <Fact>
    Public Sub FingerBatchOverFiveLinesStopsWithAnErrorFile()
        Dim Db As C_DataBase = NewDatabase()
        Dim Handler As New C_enfplog(Main, Db)
        Dim SN As String = Unique("FPL")
        Handler.SN = SN : Handler.MachID = "5"
        Dim Body As String = ""
        ' Six finger lines for six people, one more than the five that get stored.
        For i As Integer = 1 To 6
            Body &= "FP PIN=" & i & vbTab & "FID=0" & vbTab & "Size=4" & vbTab & "Valid=1" & vbTab & "TMP=T" & vbLf
        Next
        Handler.enfplog_Process(Request("POST", "/iclock/cdata?SN=" & SN & "&table=FINGERTMP&Stamp=1", Body))
        ' The first five are saved and the sixth is left out. The batch is written to an
        ' ErrorFingerOverLoop file for this serial.
        Assert.Equal(5L, Scalar(Db.TDBName, "select count(*) from ZFP_PersonFinger"))
        Assert.Single(IO.Directory.GetFiles(IO.Path.Combine(Application.StartupPath, "ErrorFile"), "*ErrorFingerOverLoop" & SN & ".txt"))
    End Sub

    ''' <summary>
    ''' A BIODATA line with a zero-padded PIN, followed by an FP line for the same person 21.
    ''' </summary>
    Shared ReadOnly BioBody As String = "BIODATA Pin=00021" & vbTab & "No=0" & vbTab & "Index=1" & vbTab & "Valid=1" & vbTab & "Duress=0" & vbTab & "Type=9" & vbTab & "MajorVer=5" & vbTab & "MinorVer=8" & vbTab & "Format=0" & vbTab & "Tmp=BIOTMP" & vbLf &
                                        "FP PIN=21" & vbTab & "FID=9" & vbTab & "Size=4" & vbTab & "Valid=1" & vbTab & "TMP=FPTMP" & vbLf

    <Fact>
    Public Sub BioDataStoresTemplatesAndItsFingerLines()
        Dim Db As C_DataBase = NewDatabase()
        Dim Handler As New C_BioData(Main, Db)
        Handler.SN = "BIO" : Handler.MachID = "6"
        Assert.True(Handler.Biolog(Request("POST", "/iclock/cdata?SN=BIO&table=BIODATA&Stamp=1", BioBody)))
        Dim Bio As DataRow = Rows(Db.TDBName, "select * from ZFP_BioTemplate").Rows(0)
        ' The padded PIN "00021" is stored as the number 21, and Type 9 goes into BioType.
        Assert.Equal(21D, Bio("PersonCardID"))
        Assert.Equal(9, Bio("BioType"))
        Assert.Equal("BIOTMP", Bio("Template"))
        ' The FP line inside a BIODATA upload is saved like a finger upload, with FID 9 becoming
        ' fingerNo 6.
        Assert.Equal(6, Scalar(Db.TDBName, "select fingerNo from ZFP_PersonFinger where PersonCardID=21 and fingerID=9"))
    End Sub

    <Fact>
    Public Sub FaceTemplatesAreStoredPerPersonAndFid()
        Dim Db As C_DataBase = NewDatabase()
        Dim Handler As New C_face(Main, Db)
        Handler.SN = "FCE" : Handler.MachID = "8"
        Dim Body As String = "FACE PIN=5" & vbTab & "FID=0" & vbTab & "SIZE=1000" & vbTab & "VALID=1" & vbTab & "TMP=F0" & vbLf &
                             "FACE PIN=5" & vbTab & "FID=1" & vbTab & "SIZE=1001" & vbTab & "VALID=1" & vbTab & "TMP=F1" & vbLf
        Handler.Facelog_Process(Request("POST", "/iclock/cdata?SN=FCE&table=FACE&Stamp=1", Body))
        ' Two faces for one person are kept apart by FID, and SIZE lands in Size_.
        Dim Faces As DataTable = Rows(Db.TDBName, "select FID, Size_, Template from ZFP_PersonFace where PersonCardID=5 order by FID")
        Assert.Equal(2, Faces.Rows.Count)
        Assert.Equal(1001, Faces.Rows(1)("Size_"))
        Assert.Equal("F1", Faces.Rows(1)("Template"))
    End Sub

    <Fact>
    Public Sub TemplatesThatCannotBeSavedAreLogged()
        Dim Db As C_DataBase = NewDatabase()
        ' All three template tables are dropped, so every save below fails.
        Exec(Db.TDBName, "drop table ZFP_BioTemplate; drop table ZFP_PersonFinger; drop table ZFP_PersonFace")
        ' Each handler gets its own suffix on a unique serial, so its log lines can be told apart
        ' in the shared display list.
        Dim SN As String = Unique("LOST")
        Dim Bio As New C_BioData(Main, Db)
        Bio.SN = SN & "B" : Bio.MachID = "6"
        Bio.Biolog(Request("POST", "/iclock/cdata?SN=" & Bio.SN & "&table=BIODATA&Stamp=1", BioBody))
        Dim Finger As New C_enfplog(Main, Db)
        Finger.SN = SN & "F" : Finger.MachID = "5"
        Finger.enfplog_Process(Request("POST", "/iclock/cdata?SN=" & Finger.SN & "&table=FINGERTMP&Stamp=1", "FP PIN=7" & vbTab & "FID=2" & vbTab & "Size=4" & vbTab & "Valid=1" & vbTab & "TMP=T2" & vbLf))
        Dim Face As New C_face(Main, Db)
        Face.SN = SN & "C" : Face.MachID = "8"
        Face.Facelog_Process(Request("POST", "/iclock/cdata?SN=" & Face.SN & "&table=FACE&Stamp=1", "FACE PIN=5" & vbTab & "FID=0" & vbTab & "SIZE=1000" & vbTab & "VALID=1" & vbTab & "TMP=F0" & vbLf))
        ' The BIODATA upload logs both a BioData and a Finger failure, because its body also
        ' carries an FP line.
        For Each Logged As String In {SN & "B-->BioData:Sql:", SN & "B-->Finger:Sql:", SN & "F-->Finger:Sql:", SN & "C-->Face:Sql:"}
            Assert.Contains(Logged, ListText())
        Next
    End Sub

    <Fact>
    Public Sub ThaiNamesAreReadInWindows874AndStoredInFnameT()
        ' SendLang 'T' in the settings row sends names to FnameT.
        Dim Db As C_DataBase = NewDatabase("insert into ZFM_ConfigServer(id,SendLang) values(1,'T')")
        Dim Thai As String = "สมชาย"
        ' The whole request, headers included, is encoded as windows-874 bytes.
        Dim Raw() As Byte = Text.Encoding.GetEncoding("windows-874").GetBytes(Request("POST", "/iclock/cdata?SN=" & NewSerial() & "&table=OPERLOG&Stamp=1", UserLine.Replace("Somchai", Thai) & vbLf))
        ' ckDisplayData puts the request text into the display list. It is reset in Finally so
        ' other tests see the default.
        Main.ckDisplayData = True
        Try
            Assert.EndsWith("OK", Analyse(Raw))
            ' The name appears intact in the list only if Analyse decoded the bytes as
            ' windows-874.
            Assert.Contains("Name=" & Thai, ListText())
        Finally
            Main.ckDisplayData = False
        End Try
        Dim Handler As New C_oplog(Main, Db)
        Handler.SN = "OPS" : Handler.MachID = "3"
        ' The decoded text is passed straight to oplog to check where the name is stored.
        Assert.True(Handler.oplog(Text.Encoding.GetEncoding("windows-874").GetString(Raw)))
        Assert.Equal(Thai, Scalar(Db.TDBName, "select FnameT from ZFP_Person"))
    End Sub
End Class
