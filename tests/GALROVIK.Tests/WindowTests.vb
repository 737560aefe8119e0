Imports System.Reflection
Imports Microsoft.Win32

''' <summary>
''' The main window's buttons and menus, called as their Click events call them.
''' </summary>
Public Class WindowTests
    ''' <summary>
    ''' Finds the private instance handler by name and invokes it with the form as sender and empty
    ''' event args, as a Click event would; a wrong name leaves GetMethod returning Nothing, so the
    ''' Invoke call throws.
    ''' </summary>
    Friend Shared Sub Click(ByVal Form As Object, ByVal Handler As String)
        Form.GetType().GetMethod(Handler, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(Form, New Object() {Form, EventArgs.Empty})
    End Sub

    <Fact>
    Public Sub StartWebServerSavesAddressListensAndStops()
        ' Points the registry at a fresh database before the server starts.
        NewDatabase()
        Dim Port As Integer = FreePort()
        Main.txtIP.Text = "127.0.0.1" : Main.txtPort.Text = Port.ToString() : Main.txtMaxListen.Text = "5"
        Click(Main, "BtnStart_Click")
        ' WaitFor polls up to 100 times at 100 ms, pumping window messages, so the start has about
        ' ten seconds to report "On line".
        WaitFor(Function() Main.txtstatus.Text = "On line")
        Assert.Equal("Stop Web Server", Main.BtnStart.Text)
        ' The port and maximum listen count typed into the window are read back from this key.
        Dim Key As RegistryKey = Registry.LocalMachine.OpenSubKey("Software\Ixdenex\ZK")
        Assert.Equal(Port.ToString(), Key.GetValue("Port"))
        Assert.Equal("5", Key.GetValue("MaxLis"))
        Dim SN As String = NewSerial()
        ' An options request from a new serial must be answered with text naming that serial.
        Assert.Contains("GET OPTION FROM: " & SN, SendToPort(Port, Request("GET", "/iclock/cdata?SN=" & SN & "&options=all")))
        ' The same button stops the server; the later connection attempt must fail, showing the
        ' listener has closed.
        Click(Main, "BtnStart_Click")
        Assert.Equal("Off line", Main.txtstatus.Text)
        Assert.Equal("Start Web Server", Main.BtnStart.Text)
        Assert.ThrowsAny(Of Net.Sockets.SocketException)(Function() New Net.Sockets.TcpClient("127.0.0.1", Port))
    End Sub

    <Fact>
    Public Sub ListShowsLinesWhenEnabledAndFiltersBySerial()
        Click(Main, "Button1_Click")
        Main.WriteText_To_Listbox("hidden line")
        Assert.Equal(0, Main.ListBox1.Items.Count)
        ' The Finally block toggles the list back and empties the serial filter even when an
        ' assertion fails, because Main is shared by every test.
        Click(Main, "ShowListToolStripMenuItem_Click")
        Try
            Assert.Equal("Disable List", Main.ShowListToolStripMenuItem.Text)
            Main.WriteText_To_Listbox("A1 shown")
            ' With the filter set to B2, the A1 line is dropped and the B2 line kept.
            Main.txtSN.Text = "B2"
            Main.WriteText_To_Listbox("A1 filtered out")
            Main.WriteText_To_Listbox("B2 Receive cdata|GET /iclock/cdata?SN=B2")
            Assert.Equal(New Object() {"A1 shown", "B2 Receive cdata|GET /iclock/cdata?SN=B2"}, Main.ListBox1.Items.Cast(Of Object).ToArray())
            ' Selecting an item shows only the text after its '|' in TextBox1.
            Main.ListBox1.SelectedIndex = 1
            Assert.Equal("GET /iclock/cdata?SN=B2", Main.TextBox1.Text)
        Finally
            Main.txtSN.Text = ""
            Click(Main, "ShowListToolStripMenuItem_Click")
        End Try
        Assert.Equal("Enable List", Main.ShowListToolStripMenuItem.Text)
        Assert.False(Main.ckDisplayData)
        Click(Main, "ClearListToolStripMenuItem_Click")
        Assert.Equal(0, Main.ListBox1.Items.Count)
        Assert.Equal("", Main.TextBox1.Text)
    End Sub

    <Fact>
    Public Sub SaveFileWritesTheListAndALongListIsSavedAndCleared()
        NewDatabase()
        Dim Folder As String = IO.Path.Combine(Application.StartupPath, "ErrorFile")
        Click(Main, "Button1_Click")
        Main.WriteError_To_Listbox("first line|detail")
        Main.SaveTextFile()
        Dim Saved As String = IO.Path.Combine(Folder, "Error" & Main.ErrorFile & ".txt")
        Assert.Contains("first line|detail", IO.File.ReadAllText(Saved))
        Threading.Thread.Sleep(1100)
        ' Writing 2002 lines passes the list's limit: lines up to 2000 end up in the saved file
        ' and the list keeps only 2001 and 2002.
        For i As Integer = 1 To 2002
            Main.WriteError_To_Listbox("line " & i)
        Next
        Assert.Equal(New Object() {"line 2001", "line 2002"}, Main.ListBox1.Items.Cast(Of Object).ToArray())
        Assert.Contains("line 2000", IO.File.ReadAllText(IO.Path.Combine(Folder, "Error" & Main.ErrorFile & ".txt")))
        Click(Main, "Button1_Click")
    End Sub

    <Fact>
    Public Sub TrayIconCyclesThroughTheTrafficLights()
        ' A fresh window, not the shared Main, so the icon cycle begins at its first state.
        Dim Form As New Mainserver
        Dim Colors As New List(Of Color)
        For i As Integer = 1 To 3
            Form.ChangICon()
            Colors.Add(Form.NotifyIcon1.Icon.ToBitmap().GetPixel(8, 8))
        Next
        ' Loose colour thresholds tell red, amber and green apart from one sampled pixel.
        Assert.True(Colors(0).R > 200 AndAlso Colors(0).G < 50, "red")
        Assert.True(Colors(1).R > 200 AndAlso Colors(1).G > 150, "amber")
        Assert.True(Colors(2).R < 50 AndAlso Colors(2).G > 150, "green")
    End Sub
End Class
