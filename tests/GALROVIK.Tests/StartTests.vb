Imports Microsoft.Win32

Public Class StartTests
    <Fact>
    Public Sub StartReadsSettingsPreparesDatabaseAndListens()
        Dim Name As String = Unique("Start")
        SaveSettings(Name)
        Dim Port As Integer = FreePort()
        ' The listener reads its IP, Port and MaxLis from this key. A free port keeps it from
        ' clashing with other listeners.
        Dim Key As RegistryKey = Registry.LocalMachine.CreateSubKey("Software\Ixdenex\ZK")
        Key.SetValue("IP", "127.0.0.1") : Key.SetValue("Port", Port.ToString()) : Key.SetValue("MaxLis", "10")
        ' Emptying the cached databases lets the checks below see the database that start-up
        ' itself prepares.
        ForgetDatabases()
        Dim Form As New Mainserver
        ' Showing the form runs start-up. It sets the thread culture, builds the connection string
        ' from the saved settings, prepares the database and starts listening.
        Form.Show()
        Try
            Assert.Equal("en-US", Threading.Thread.CurrentThread.CurrentCulture.Name)
            Assert.Contains("pwd=" & SqlPassword & ";", ModulClass.xConRegisty)
            Assert.True(C_DataBase.MemDB.ContainsKey(Name))
            Assert.Equal(1L, Scalar(Name, "select count(*) from sqlite_master where name='ZFP_BioTemplate'"))
            ' The status text turns "On line" once listening, and a real handshake over TCP
            ' confirms it.
            WaitFor(Function() Form.txtstatus.Text = "On line")
            Dim Reply As String = SendToPort(Port, Request("GET", "/iclock/cdata?SN=" & NewSerial() & "&options=all"))
            Assert.Contains("GET OPTION FROM: ", Reply)
            ' The menu items hide the form, show it, then hide it again.
            WindowTests.Click(Form, "ToolStripMenuItem4_Click")
            Assert.False(Form.Visible)
            WindowTests.Click(Form, "ToolStripMenuItem3_Click")
            Assert.True(Form.Visible)
            WindowTests.Click(Form, "HideToolStripMenuItem_Click")
            Assert.False(Form.Visible)
        Finally
            ' Runs even when an assertion fails, so later tests start from a hidden form.
            Form.Btstart()
            Form.Hide()
        End Try
    End Sub

    <Fact>
    Public Sub DatabaseSettingsComeFromTheDatabase()
        Dim Db As C_DataBase = NewDatabase("insert into ZFM_ConfigServer(id,Path_server,SendLang,Ck_TigerDB) values(1,'/tmp/photos','T',1);" &
                                           "insert into ZFM_Case(Tcase) values(13); insert into ZFP_ExportFormat(ExportID,FormatText) values(4,'000000')")
        ' Row 1 of ZFM_ConfigServer supplies the photo path, the send language and the TigerDB
        ' flag. Ck_LineNotify stays False since the row leaves it unset.
        Assert.Equal("/tmp/photos", Db.pathPhoto)
        Assert.Equal("T", Db.SendLang)
        Assert.True(Db.Ck_TigerDB)
        Assert.False(Db.Ck_LineNotify)
        ' Ck_Case comes from ZFM_Case, and formatpersonCode comes from the ZFP_ExportFormat row
        ' with ExportID 4.
        Assert.Equal(13, Db.Ck_Case)
        Assert.Equal("000000", Db.formatpersonCode)
        ' A second CheckDataBase for a name already in MemDB returns the cached instance, even
        ' when given an empty connection string.
        Assert.Same(Db, New C_DataBase(Main).CheckDataBase(Db.TDBName, ""))
    End Sub

    <Fact>
    Public Sub DatabaseWithoutSettingsRowsKeepsDefaults()
        Dim Db As C_DataBase = NewDatabase()
        ' With no settings rows, the path is empty, the language is "E", the case is 1 and the
        ' code format is "00000".
        Assert.Equal("", Db.pathPhoto)
        Assert.Equal("E", Db.SendLang)
        Assert.Equal(1, Db.Ck_Case)
        Assert.Equal("00000", Db.formatpersonCode)
    End Sub

    <Fact>
    Public Sub UnreachableDatabaseKeepsDefaultsAndIsStillListed()
        Dim Name As String = Unique("Down")
        ' Port 1 on localhost refuses the connection, and a two-second timeout keeps the wait
        ' short. The database is still registered in MemDB with its defaults.
        Dim Db As C_DataBase = New C_DataBase(Main).CheckDataBase(Name, "server=127.0.0.1,1;database=" & Name & ";uid=sa;pwd=x;Connect Timeout=2")
        Assert.Equal("00000", Db.formatpersonCode)
        Assert.Equal("", Db.pathPhoto)
        Assert.True(C_DataBase.MemDB.ContainsKey(Name))
    End Sub

    <Fact>
    Public Sub CaseTwentyThreeMakesTimeAllWithCommitTimeDefault()
        Dim Db As C_DataBase = NewDatabase("insert into ZFM_Case(Tcase) values(23)")
        ' The row is inserted without CommitTime, so a non-null value proves the column has a
        ' default.
        Exec(Db.TDBName, "insert into ZFP_TimeAll(SN,DateI,PersonCardID) values('A','2026-01-02 03:04:05',1)")
        Assert.False(IsDBNull(Scalar(Db.TDBName, "select CommitTime from ZFP_TimeAll")))
    End Sub

    <Fact>
    Public Sub EveryActiveRegisteredDatabaseIsPrepared()
        SaveSettings(Unique("Reg"))
        LoadRegisty()
        Dim First As String = Unique("RegA"), Second As String = Unique("RegB")
        ' Two active rows (Status 1) in REG_Machine, each naming its own database on the same SQL
        ' server.
        Exec("MicrosoftDataBase", "insert into REG_Machine(SN,TDBName,ServerName,UserID,PWD,Status) values" &
             "('" & First & "','" & First & "','127.0.0.1," & SqlPort & "','sa','" & SqlPassword & "',1)," &
             "('" & Second & "','" & Second & "','127.0.0.1," & SqlPort & "','sa','" & SqlPassword & "',1)")
        Try
            ForgetDatabases()
            ' LoadDBOnServer must prepare each listed database. This shows in both names being in
            ' MemDB and in the tables created in the second.
            Main.LoadDBOnServer()
            Assert.True(C_DataBase.MemDB.ContainsKey(First))
            Assert.True(C_DataBase.MemDB.ContainsKey(Second))
            Assert.Equal(1L, Scalar(Second, "select count(*) from sqlite_master where name='ZFP_PersonFace'"))
        Finally
            ' The rows are removed so that later calls to LoadDBOnServer find none.
            Exec("MicrosoftDataBase", "delete from REG_Machine")
        End Try
    End Sub

    <Fact>
    Public Sub CreateTableAddsMachineColumnsOnceAndRunsAgain()
        Dim Db As C_DataBase = NewDatabase()
        ' Runs CreateTable again on a database that already has its tables. The select below
        ' succeeds only if FaceCount, PvCount and MaxPvCount exist.
        Main.CreateTable(Db.C_ConStr)
        Dim Columns As DataTable = Rows(Db.TDBName, "select FaceCount, PvCount, MaxPvCount from ZFM_Machine")
        Assert.Equal(3, Columns.Columns.Count)
    End Sub
End Class
