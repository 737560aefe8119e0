' Runs a tray-resident TCP server form that reads its listen settings from the registry and
' prepares every registered SQL Server database. It then accepts connections on a background
' thread and passes each socket's received bytes to Client_Tcp on a thread-pool worker. Timer1
' cycles the tray icon, writes a heartbeat to the event log every two hours, and at 01:05 each day
' prunes command rows and queues REBOOT commands for every database in C_DataBase.MemDB. Log text
' from any thread is marshalled onto the UI thread into ListBox1, which is saved to a file and
' cleared once it grows past MaxShowList. Form1_Load sets the start order: culture, registry
' values, table, databases, timer, then listener.
Imports System.Data.OleDb
Imports System.IO
Imports System.Threading
Imports System.Net.Sockets
Imports System.Net
Imports Microsoft.Win32
Imports System.Text
Imports System.Security.Cryptography

Public Class Mainserver

    ''' <summary>
    ''' Activated hides the form only while this is False. Form1_Load resets it, so the first
    ''' activation after loading hides the window and leaves only the tray icon.
    ''' </summary>
    Private ckonLoad As Boolean = False
    ''' <summary>
    ''' Step of the three-icon cycle in ChangICon, kept between 1 and 3. Any other value falls back
    ''' to 1.
    ''' </summary>
    Private ckicon As Int32 = 1
    ''' <summary>
    ''' Set True by the listener thread once it starts accepting, and read on the UI thread by
    ''' Btstart to decide whether the button stops or starts the server.
    ''' </summary>
    Private listening As Boolean = False
    Private tcp As TcpListener
    Private listenThread As Thread
    Private Tcp_SocketTread As Thread
    Public DataCheckTcp As New DataTable
    ''' <summary>
    ''' Gates WriteText_To_Listbox only. WriteError_To_Listbox always writes.
    ''' </summary>
    Public ckDisplayData As Boolean = False '  เอาขึ้นเครื่อง ให้ เท่ากับ fales

    'ใช้ user จำนวนเยอะๆ ให้ใช้ MaxShowList น้อยๆ
    Private MaxShowList As Int32 = 2000
    ''' <summary>
    ''' Time of the last event-log heartbeat, compared against Now by chkTime.
    ''' </summary>
    Private CurrentDate As Date
    Private CurrentDateLineVb6 As Date
    ''' <summary>
    ''' Latch so the 01:05 job runs once within that minute. It is cleared by any tick outside
    ''' 01:05.
    ''' </summary>
    Private ckDateTime As Boolean = False
    ''' <summary>
    ''' Holds the C_DataBase made by the latest LoadConfigbyDB call. Each call replaces it.
    ''' </summary>
    Private ck_DatabaseRegister As C_DataBase
    ''' <summary>
    ''' Serializes the count check, save and clear of ListBox1 so a dump and the following Add
    ''' happen as one step.
    ''' </summary>
    Private LockObj As New Object()
    ''' <summary>
    ''' Pinned on the UI thread at load and used when formatting times, so the "01:05" comparison
    ''' and the log file names do not depend on the machine's locale.
    ''' </summary>
    Public CIEn As New System.Globalization.CultureInfo("en-US")
    ''' <summary>
    ''' Timestamp part of the last saved log file name. SaveFileToolStripMenuItem_Click reuses it to
    ''' open the file SaveTextFile just wrote.
    ''' </summary>
    Public ErrorFile As String = ""

    Private Sub Mainserver_Activated(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Activated
        If ckonLoad = False Then
            Me.Hide()
            ckonLoad = True
        End If

    End Sub


    ''' <summary>
    ''' The tray icon is hidden first so no stale icon stays in the notification area. tcp.Stop sits
    ''' in a Try because tcp is Nothing if listening never began. End then terminates every thread,
    ''' including one blocked in AcceptSocket.
    ''' </summary>
    Private Sub Mainserver_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
        NotifyIcon1.Visible = False
        Try
            tcp.Stop()
        Catch ex As Exception

        End Try
        End
    End Sub

    ''' <summary>
    ''' Replaces DataCheckTcp with a fresh, empty table each time, so any earlier rows are dropped.
    ''' </summary>
    Public Sub Add_Table()
        DataCheckTcp = New DataTable
        DataCheckTcp.Columns.Add("TCP", GetType(String))
        DataCheckTcp.Columns.Add("Time", GetType(Date))
        DataCheckTcp.Columns.Add("txtSendReceive", GetType(String))
    End Sub

    ''' <summary>
    ''' Brings one database's schema up to date. Each DDL statement has its own Try, so a statement
    ''' that fails because the table or column already exists does not stop the rest, and the method
    ''' can run on every start.
    ''' </summary>
    Public Sub CreateTable(ByVal C_ConStr As String)
        Dim C_connExecute As New connExecute(C_ConStr)
        C_connExecute.cmdConnection()
        Try
            C_connExecute.sqlStr = "CREATE TABLE [ZFP_PersonFace](" & _
                              "[PersonCardID] [numeric](18, 0) NOT NULL,[FID] [int] NOT NULL,[Template] [ntext] NULL,[Size_] [int] NULL,[Valid_] [nvarchar](50) NULL,CONSTRAINT [PK_ZFP_PersonFace] PRIMARY KEY CLUSTERED ([PersonCardID] ASC,[FID] ASC  ) ON [PRIMARY] ) ON [PRIMARY] TEXTIMAGE_ON [PRIMARY]"
            C_connExecute.cmdTxt()
            C_connExecute.ExecuteNonQuery()
        Catch ex As Exception

        End Try


        Try
            ' Kept apart from the next ALTER: SQL Server applies one ALTER TABLE as a whole, so if
            ' any of the four later columns already exists none of them is added, while FaceCount
            ' still is.
            C_connExecute.sqlStr = "Alter TABLE [ZFM_Machine] add FaceCount int Null"
            C_connExecute.cmdTxt()
            C_connExecute.ExecuteNonQuery()
        Catch ex As Exception


        End Try


        Try
            C_connExecute.sqlStr = "Alter TABLE [ZFM_Machine] add PvCount int Null, MaxFingerCount int Null,MaxFaceCount int Null,MaxFvCount int Null,MaxPvCount int Null"
            C_connExecute.cmdTxt()
            C_connExecute.ExecuteNonQuery()
        Catch ex As Exception

        End Try

        Try
            C_connExecute.sqlStr = "CREATE TABLE [ZFP_BioTemplate](" & _
                "[BioID] [numeric](18, 0) IDENTITY(1,1) NOT NULL,[PersonCardID] [numeric](18, 0) NULL,[TemplateNo] [nvarchar](50) NULL,[TemplateIndex] [int] NULL,[ValidFlag] [nvarchar](10) NULL,[IsDuress] [nvarchar](10) NULL,[BioType] [int] NULL,[MajorVer] [nvarchar](50) NULL,[MinorVer] [nvarchar](50) NULL,[DataFormat] [int] NULL,[Template] [ntext] NULL,CONSTRAINT [PK_ZFP_BioTemplate] PRIMARY KEY CLUSTERED ([BioID] ASC ) ON [PRIMARY] ) ON [PRIMARY] TEXTIMAGE_ON [PRIMARY]"
            C_connExecute.cmdTxt()
            C_connExecute.ExecuteNonQuery()
        Catch ex As Exception

        End Try

        C_connExecute.Close()
    End Sub

    ''' <summary>
    ''' Reads the distinct active registrations, builds a SQL Server connection string for each, and
    ''' prepares its schema and configuration. When there are no rows, or when anything throws even
    ''' after some rows were handled, it falls back to xConRegisty and TDBName.
    ''' </summary>
    Public Sub LoadDBOnServer()
        Try
            Dim sqlcmd As New connExecute(xConMicrosoftDataBase)
            sqlcmd.Open()
            Dim dadap As IDataReader = sqlcmd.ExecuteReader("select distinct TDBName, ServerName, UserID, PWD from REG_Machine Where   Status=1 ", Nothing, CommandBehavior.Default)
            Dim ck_i As Int32 = 0
            Dim C_ConStr As String
            While dadap.Read
                ' Appending "" turns a DBNull field into an empty string. For example, ServerName
                ' srv1, TDBName db1, UserID u and PWD p give
                ' "server=srv1;database=db1;uid=u;pwd=p;application name=...".
                C_ConStr = "server=" & dadap("ServerName") & "" & _
                       ";database=" & dadap("TDBName") & "" & _
                       ";uid=" & dadap("UserID") & "" & _
                       ";pwd=" & dadap("PWD") & "" & _
                       ";application name=IxdenexWebServer_app"
                CreateTable(C_ConStr)
                LoadConfigbyDB(dadap("TDBName") & "", C_ConStr)
                ck_i = ck_i + 1
            End While

            If ck_i = 0 Then  ' Cancel Database
                CreateTable(xConRegisty)
                LoadConfigbyDB(TDBName, xConRegisty)
            End If
            dadap.Close()
            sqlcmd.Close()
        Catch ex As Exception
            CreateTable(xConRegisty)
            LoadConfigbyDB(TDBName, xConRegisty)
        End Try
    End Sub

    ''' <summary>
    ''' Creates a new C_DataBase bound to this form, has it check the named database, and logs its
    ''' Ck_LineNotify value.
    ''' </summary>
    Public Sub LoadConfigbyDB(ByVal xDB_Name As String, ByVal Con As String)
        ck_DatabaseRegister = New C_DataBase(Me)
        ck_DatabaseRegister.CheckDataBase(xDB_Name, Con)
        Me.WriteError_To_Listbox("Ck_LineNotify = " & ck_DatabaseRegister.Ck_LineNotify)
    End Sub



    ''' <summary>
    ''' getIP must run before Btstart, because Btstart refuses to start while any of the three text
    ''' boxes is empty. The culture is set first so that every later formatting call uses en-US.
    ''' </summary>
    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        System.Threading.Thread.CurrentThread.CurrentCulture = CIEn
        getIP()
        Add_Table()
        LoadRegisty()
        LoadDBOnServer()
        ckDisplayData = True
        NotifyIcon1.Visible = True
        Application.EnableVisualStyles()
        ckicon = 2
        ckDisplayData = False
        ckonLoad = False
        ' Starting the clock here puts the first heartbeat two hours after load.
        CurrentDate = Now()
        CurrentDateLineVb6 = Now()

        Timer1.Start()
        ' listening is still False here, so Btstart always takes its start branch and launches
        ' ListenClient on a new thread, provided the settings are filled in.
        Btstart()

    End Sub

    Private Sub Button3_Click(ByVal Sender As System.Object, ByVal e As System.EventArgs) Handles Button3.Click
        Dim configForm As New frmConfig
        configForm.ShowDialog()
    End Sub

    Private Sub Timer1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer1.Tick
        Try
            ChangICon()
        Catch ex As Exception
            WriteError_To_Listbox("ChangICon:" & ex.Message & "|" & ex.StackTrace)
        End Try


    End Sub

    ''' <summary>
    ''' Advances the icon 1→2→3→1 on each tick, then runs the time-based jobs. chkTime is not
    ''' wrapped here, so if it throws, Timer1_Tick logs the error and chkDeleteCommand is skipped
    ''' for that tick.
    ''' </summary>
    Public Sub ChangICon()

        Select Case ckicon
            Case 1
                NotifyIcon1.Icon = My.Resources.Resources.Traffic_Light1
                ckicon = 2
            Case 2
                NotifyIcon1.Icon = My.Resources.Resources.Traffic_Light2
                ckicon = 3
            Case 3
                NotifyIcon1.Icon = My.Resources.Resources.Traffic_Light3
                ckicon = 1
            Case Else
                ckicon = 1
        End Select

        chkTime()

        Try
            chkDeleteCommand()
        Catch ex As Exception
            WriteError_To_Listbox("chkDeleteCommand:" & ex.Message & "|" & ex.StackTrace)
        End Try

    End Sub

    ''' <summary>
    ''' VB's DateDiff with Hour truncates elapsed hours. For example, with a last entry at 10:30, a
    ''' tick at 12:29 gives 1 and returns, while a tick at 12:30 gives 2 and writes.
    ''' </summary>
    Public Sub chkTime()
        If DateDiff(DateInterval.Hour, CurrentDate, Now()) < 2 Then Exit Sub

        System.Diagnostics.EventLog.WriteEntry("Ixdenex web server", "IxdenexService is running")
        CurrentDate = Now()
    End Sub

    ''' <summary>
    ''' The job runs only on a tick whose en-US "HH:mm" reads exactly 01:05, so it depends on Timer1
    ''' firing within that minute. ckDateTime stops repeats within the minute.
    ''' </summary>
    Public Sub chkDeleteCommand()

        Dim xtime As String = Now.ToString("HH:mm", CIEn)
        If xtime = "01:05" Then
            If ckDateTime = False Then
                ' The flag is set before the work, so if one database throws, the later ticks in
                ' the same minute do not start again and queue REBOOT rows a second time.
                ckDateTime = True

                ' MemDB can be Nothing when no database has been registered. Otherwise each
                ' registered database is pruned first and then given REBOOT commands.
                If C_DataBase.MemDB IsNot Nothing Then
                    For Each xC_database As C_DataBase In C_DataBase.MemDB.Values
                        Me.Del_DatabyDatabase(xC_database)
                        Me.ReBootAuto(xC_database)
                    Next
                End If


                ' Its own Try, so a failure here does not reach ChangICon's handler and is not
                ' logged.
                Try

                    Dim C_LineAPI As New C_LineAPINotify
                    C_LineAPI.MEM_deleteDatabase()
                Catch ex As Exception

                End Try

            End If
        Else
            ckDateTime = False
        End If

    End Sub


    ''' <summary>
    ''' Nightly maintenance on one database over one connection, with each statement in its own Try
    ''' so a failing statement does not skip the rest. It deletes commands committed more than three
    ''' months ago, deletes never-sent commands (null CmdTransTime) older than two days, and trims
    ''' sent commands.
    ''' </summary>
    Public Sub Del_DatabyDatabase(ByVal xC_database As C_DataBase)

        Dim cmd As New connExecute(xC_database.C_ConStr)
        cmd.Open()
        cmd.cmdConnection()


        cmd.sqlStr = "Delete FROM ZFP_CommanManchine WHERE CmdCommitTime < DATEADD(Month,-3,Getdate()) "
        cmd.cmdTxt()
        Try
            cmd.ExecuteNonQuery()
        Catch ex As Exception

        End Try

        cmd.sqlStr = "delete FROM ZFP_CommanManchine WHERE CmdTransTime is null and (CmdCommitTime < DATEADD(day,-2,Getdate()))"
        cmd.cmdTxt()
        Try
            cmd.ExecuteNonQuery()
        Catch ex As Exception

        End Try


        ' SQL Server's SUBSTRING with start 0 returns one character fewer than the length, so this
        ' keeps the text before the first 'Valid'. For example, 'ABCValidX' gives CHARINDEX 4 and
        ' becomes 'ABC'. Rows with no 'Valid', or with 'Valid' at position 1, yield '' and are
        ' left alone.
        cmd.sqlStr = "update ZFP_CommanManchine set CmdContent = SUBSTRING(CmdContent, 0, CHARINDEX('Valid',CmdContent))  where SUBSTRING(CmdContent, 0, CHARINDEX('Valid',CmdContent)) <> '' and CmdTransTime is not null "
        cmd.cmdTxt()
        Try
            cmd.ExecuteNonQuery()
        Catch ex As Exception

        End Try

        ' Index rebuilds and file shrinks run for every other Ck_Case value.
        If xC_database.Ck_Case <> 21 Then ' ของเภสัช จะไม่ shrink แฟ้มข้อมูล /reindex

            cmd.sqlStr = "ALTER INDEX [PK_WFP_CommanManchine] ON [ZFP_CommanManchine] REBUILD "
            cmd.cmdTxt()
            Try
                cmd.ExecuteNonQuery()
            Catch ex As Exception

            End Try

            cmd.sqlStr = "ALTER INDEX [IX_ZFP_CommanManchine] ON [ZFP_CommanManchine] REBUILD "
            cmd.cmdTxt()
            Try
                cmd.ExecuteNonQuery()
            Catch ex As Exception

            End Try

            Try
                Dim cmdDB As New connExecute(xC_database.C_ConStr)
                cmdDB.Open()
                ' A second connection is opened because this reader keeps cmdDB's connection busy
                ' while cmd runs a SHRINKFILE for each row.
                Dim dadapDB As IDataReader = cmdDB.ExecuteReader("SELECT file_id, name AS logical_name, physical_name FROM sys.database_files", Nothing, CommandBehavior.Default)
                While dadapDB.Read
                    ' Quotes are doubled so a logical name containing an apostrophe still forms a
                    ' valid literal. The 10 is the target file size in MB.
                    cmd.sqlStr = "DBCC SHRINKFILE (N'" & Replace(dadapDB("logical_name") & "", "'", "''") & "'" & ", 10);"
                    cmd.cmdTxt()
                    Try
                        cmd.ExecuteNonQuery()
                    Catch ex As Exception

                    End Try
                End While
                dadapDB.Close()
                cmdDB.Close()
            Catch ex As Exception

            End Try
        End If

        cmd.Close()
    End Sub


    ''' <summary>
    ''' Queues a REBOOT command with User_id 0 for every row of ZFM_Machine. Each insert opens its
    ''' own connection because the open reader holds cmd's connection. Val turns a null or
    ''' non-numeric MachID into 0.
    ''' </summary>
    Public Sub ReBootAuto(ByVal xC_database As C_DataBase)
        Try
            Dim dadap As Object
            Dim cmd As New connExecute(xC_database.C_ConStr)
            cmd.Open()
            dadap = cmd.ExecuteReader("select machid from ZFM_Machine ", Nothing, CommandBehavior.Default)

            While dadap.Read
                cmdsqlStr = "INSERT INTO [ZFP_CommanManchine]([MachID],[CmdContent],[User_id]) VALUES(" & Val(dadap("MachID") & "") & ",'REBOOT',0)"

                Dim cmdDB As New connExecute(xC_database.C_ConStr)
                cmdDB.Open()
                cmdDB.cmdConnection()
                cmdDB.sqlStr = cmdsqlStr
                cmdDB.cmdTxt()
                Try
                    cmdDB.ExecuteNonQuery()
                Catch ex As Exception

                End Try
                cmdDB.Close()
            End While
            dadap.Close()
            cmd.Close()
        Catch ex As Exception

        End Try
    End Sub


    ''' <summary>
    ''' Toggles the server. Stopping calls tcp.Stop, which makes the blocked AcceptSocket in
    ''' ListenClient throw; that error is logged there. Starting only launches the thread, and
    ''' listening becomes True later, once the listener is up.
    ''' </summary>
    Public Sub Btstart()

        If txtIP.Text = "" Or txtPort.Text = "" Or txtMaxListen.Text = "" Then
            MessageBox.Show("กรูณาตั้งค่า IP/port ก่อนการใช้งาน", "คำเตือน", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return
        End If
        ' Runs before either branch, so even a stop rewrites the registry with the current box
        ' values.
        SaveIP()
        Try
            If listening Then
                tcp.Stop()
                listening = False
                BtnStart.Text = "Start Web Server"
                ListBox1.Items.Add(Format(Now(), "dd-MMM-yyy HH:mm ") & "Stop Web Server")
                txtstatus.Text = "Off line"
            Else
                listenThread = New Thread(AddressOf ListenClient)
                listenThread.Start()
            End If
        Catch ex As Exception
            WriteError_To_Listbox("listening:BtnStart_Click:" & ex.Message & "|" & ex.StackTrace)
        End Try

    End Sub
    Private Sub BtnStart_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnStart.Click
        Btstart()

    End Sub

    ''' <summary>
    ''' CreateSubKey opens the key if it exists and creates it otherwise. Writing under LocalMachine
    ''' needs rights to that hive.
    ''' </summary>
    Public Sub SaveIP()
        Dim reg As RegistryKey = Registry.LocalMachine.CreateSubKey("Software\Ixdenex\ZK")  'ผมใปสร้าง key ZK นะครับ
        reg.SetValue("IP", Me.txtIP.Text)
        reg.SetValue("Port", Me.txtPort.Text)
        reg.SetValue("MaxLis", Me.txtMaxListen.Text)
    End Sub

    ''' <summary>
    ''' GetValue returns Nothing for a missing value, and assigning that leaves the box empty, which
    ''' makes Btstart show its warning. Registry errors are swallowed so the form still loads.
    ''' </summary>
    Public Sub getIP()
        Try
            Dim reg As RegistryKey = Registry.LocalMachine.CreateSubKey("Software\Ixdenex\ZK")  'ผมใปสร้าง key ZK นะครับ
            Me.txtIP.Text = reg.GetValue("IP")
            Me.txtPort.Text = reg.GetValue("Port")
            Me.txtMaxListen.Text = reg.GetValue("MaxLis")
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Runs on its own thread. A bind or start failure writes a timestamped error file and ends the
    ''' whole process. MaxListen is 0 when the box is empty or non-numeric, and then the listener
    ''' starts with its default backlog.
    ''' </summary>
    Private Sub ListenClient()

        listening = False
        Try
            tcp = New TcpListener(IPAddress.Parse(txtIP.Text), Convert.ToInt32(txtPort.Text))
            Dim MaxListen As Int32 = Val(txtMaxListen.Text)
            If MaxListen = 0 Then
                tcp.Start()
            Else
                tcp.Start(MaxListen)
            End If

            Me.WriteError_To_Listbox(Format(Now(), "dd-MMM-yyy HH:mm ") & "Start Web Server")
            WriteText("Stop Web Server", Me.BtnStart)
            WriteText("On line", txtstatus)

        Catch ex As Exception
            ' Hyphens replace colons in the time because colons are not allowed in Windows file
            ' names.
            Dim ckFileErrorFailure As String = Application.StartupPath & "\ErrorFile\" & Format(Now(), "yyyy-MMM-dd HH-mm-ss") & "ListenClient.txt"
            IO.File.AppendAllText(ckFileErrorFailure, ex.Message, System.Text.Encoding.UTF8)

            Try
                tcp.Stop()
            Catch ex2 As Exception
            End Try
            End
        End Try

        Try

            ' Each accepted socket is queued to the thread pool, so the loop returns to
            ' AcceptSocket at once. The loop ends only through an exception, such as the one
            ' tcp.Stop causes.
            listening = True
            Dim obj As Socket
            While listening
                obj = tcp.AcceptSocket() ' จะ lock ram
                ThreadPool.QueueUserWorkItem(New WaitCallback(AddressOf Tcp_Socket), obj)
            End While
            tcp.Stop()
        Catch ex As Exception
            WriteError_To_Listbox("listening:AcceptSocket:" & ex.Message & "|" & ex.StackTrace)
        End Try
    End Sub

    ''' <summary>
    ''' Waits two seconds so the client's request can arrive, then makes a single Receive into a
    ''' 2,097,152-byte buffer (&amp;H1FFFFF + 1). Analysis therefore sees only the bytes that
    ''' arrived by then.
    ''' </summary>
    Private Sub Tcp_Socket(ByVal obj As Object)
        Dim mSocket As Socket = CType(obj, Socket)
        Thread.Sleep(2000)

        Dim bytesRecieved As Byte() = New Byte(&H1FFFFF) {}
        Dim databyte() As Byte
        Dim k As Integer
        Dim xcount As Integer
        Try
            xcount = mSocket.Receive(bytesRecieved)
        Catch ex As SocketException
            WriteError_To_Listbox("MySocket : " & ex.Message & "|" & ex.StackTrace)
            mSocket.Close()
            Return
        End Try
        k = 0
        Try

            ' If the peer closed without sending, xcount is 0, ReDim(-1) gives an empty array, and
            ' the copy loop is skipped.
            ReDim databyte(xcount - 1)
            While k < xcount
                databyte(k) = bytesRecieved(k)
                k = k + 1
            End While
        Catch ex As Exception
            WriteError_To_Listbox("databyte : " & ex.Message & "|" & ex.StackTrace)
        End Try

        Try
            ' The socket is handed to Client_Tcp along with the data. This method does not close
            ' it on this path.
            Dim xtcp As New Client_Tcp(Me)
            xtcp.mySocket = mSocket
            xtcp.Analysis(databyte)
        Catch ex As Exception
            WriteError_To_Listbox("Analysis : " & ex.Message & "|" & ex.StackTrace)

        End Try

    End Sub

    Public Delegate Sub CallBackWriteText(ByVal text As String, ByVal obj As Object)
    ''' <summary>
    ''' obj is late-bound and needs InvokeRequired and Text members. Me.Invoke blocks the listener
    ''' thread until the UI thread has set the text.
    ''' </summary>
    Private Sub WriteText(ByVal text As String, ByVal obj As Object)
        Try
            If obj.InvokeRequired Then
                Dim c As New CallBackWriteText(AddressOf WriteText)
                Me.Invoke(c, New Object() {text, obj})
            Else
                obj.Text = text
            End If
        Catch ex As Exception
            MessageBox.Show("WriteText:" & ex.Message & "|" & ex.StackTrace)
        End Try
    End Sub


    Public Delegate Sub CallBackWriteText_To_Listbox(ByVal text As String)
    ''' <summary>
    ''' Writes regardless of ckDisplayData. Off the UI thread it re-invokes itself through the
    ''' delegate, and on the UI thread InvokeRequired is False, so the item is added there.
    ''' </summary>
    Public Sub WriteError_To_Listbox(ByVal text As String)
        Try
            If ListBox1.InvokeRequired Then
                Dim c As New CallBackWriteText_To_Listbox(AddressOf WriteError_To_Listbox)
                Me.Invoke(c, New Object() {text})
            Else
                SyncLock LockObj
                    If ListBox1.Items.Count > MaxShowList Then
                        SaveTextFile()
                        ListBox1.Items.Clear()
                    End If
                    ListBox1.Items.Add(text)
                End SyncLock
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Names the file with a 12-hour clock and AM/PM down to the second, and skips writing if that
    ''' file exists. Two saves within the same second therefore keep only the first dump. Entries
    ''' are separated by a dashed line.
    ''' </summary>
    Public Sub SaveTextFile()
        Dim text As String
        Try
            ErrorFile = Now().ToString("yyyy-MM-dd hhmmsstt", CIEn)
            Dim SBuilder As New System.Text.StringBuilder
            For i As Int32 = 0 To ListBox1.Items.Count - 1
                SBuilder.AppendLine(ListBox1.Items.Item(i))
                SBuilder.AppendLine("------------------------------------------------")
            Next
            text = Application.StartupPath & "\ErrorFile\Error" & ErrorFile & ".txt"
            If Not IO.File.Exists(text) Then
                My.Computer.FileSystem.WriteAllText(text, SBuilder.ToString, False)
            End If
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Adds text only while the list is enabled. When txtSN holds text, only entries containing it
    ''' are kept.
    ''' </summary>
    Public Sub WriteText_To_Listbox(ByVal text As String)
        Try
            If ckDisplayData = True Then
                If ListBox1.InvokeRequired Then
                    Dim c As New CallBackWriteText_To_Listbox(AddressOf WriteText_To_Listbox)
                    Me.Invoke(c, New Object() {text})
                Else
                    SyncLock LockObj
                        If ListBox1.Items.Count > MaxShowList Then
                            SaveTextFile()
                            ListBox1.Items.Clear()
                        End If
                        If txtSN.Text.Trim <> "" Then
                            If InStr(text, txtSN.Text.Trim) > 0 Then
                                ListBox1.Items.Add(text)
                            End If
                        Else
                            ListBox1.Items.Add(text)
                        End If

                    End SyncLock
                End If
            End If
        Catch ex As Exception
        End Try
    End Sub


    ''' <summary>
    ''' Errors are logged as "message|stack trace", so this shows the second '|'-separated segment.
    ''' Items without a '|' throw inside the Try and leave TextBox1 unchanged.
    ''' </summary>
    Private Sub ListBox1_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ListBox1.SelectedIndexChanged

        Dim MyText As String = ListBox1.SelectedItem
        Try
            Dim ckSp() As String
            ckSp = MyText.Split("|")
            TextBox1.Text = ckSp(1)
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Opens the file with the shell's default handler. If that raises Win32Exception, it retries
    ''' through xdg-open with the path in quotes.
    ''' </summary>
    Private Sub SaveFileToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SaveFileToolStripMenuItem.Click
        SaveTextFile()
        Try
            System.Diagnostics.Process.Start(Application.StartupPath & "\ErrorFile\Error" & ErrorFile & ".txt")
        Catch ex As System.ComponentModel.Win32Exception
            System.Diagnostics.Process.Start("xdg-open", """" & IO.Path.Combine(Application.StartupPath, "ErrorFile", "Error" & ErrorFile & ".txt") & """")
        End Try
    End Sub

    Private Sub ClearListToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ClearListToolStripMenuItem.Click
        ListBox1.Items.Clear()
        TextBox1.Text = ""
    End Sub

    ''' <summary>
    ''' Enabling clears the txtSN filter, so every entry is listed until a new filter is typed.
    ''' </summary>
    Private Sub ShowListToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ShowListToolStripMenuItem.Click
        If ckDisplayData = False Then
            ckDisplayData = True
            ShowListToolStripMenuItem.Text = "Disable List"
            GroupBox2.Visible = True
            txtSN.Text = ""
        Else
            ckDisplayData = False
            ShowListToolStripMenuItem.Text = "Enable List"
            GroupBox2.Visible = False
        End If
    End Sub

    Private Sub HideToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles HideToolStripMenuItem.Click
        Me.Hide()
    End Sub

    Private Sub ExitToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ExitToolStripMenuItem.Click
        Try
            NotifyIcon1.Visible = False
            tcp.Stop()
        Catch ex As Exception

        End Try
        End
    End Sub

    Private Sub ToolStripMenuItem3_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ToolStripMenuItem3.Click
        Me.Activate()
        Me.Show()

    End Sub

    Private Sub ToolStripMenuItem5_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ToolStripMenuItem5.Click
        Try
            NotifyIcon1.Visible = False
            tcp.Stop()
        Catch ex As Exception

        End Try
        End
    End Sub

    Private Sub ToolStripMenuItem4_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ToolStripMenuItem4.Click
        Me.Hide()
    End Sub

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        ListBox1.Items.Clear()
        TextBox1.Text = ""
    End Sub

    ''' <summary>
    ''' Runs the same cleanup as the nightly job at 01:05 on demand, but without a Try, so an
    ''' exception here is not caught.
    ''' </summary>
    Private Sub Button2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button2.Click
        Dim C_LineAPI As New C_LineAPINotify
        C_LineAPI.MEM_deleteDatabase()
    End Sub


End Class
