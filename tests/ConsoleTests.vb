'Issue 5: the console server link: connect, disconnect, pings and the console's instructions.
<Collection("App")>
Public Class ConsoleTests
    Implements IDisposable

    Private Const Hello = "<connect><application>RFID Termilal</application></connect>|"
    Private Const Output = "<output><reader>1</reader><green>on</green><relay1>on</relay1><relay2>off</relay2><relay3>off</relay3><relay4>off</relay4><timeout>1</timeout></output>"
    Private ReadOnly App As AppFixture
    Private ReadOnly m As FrmMain
    Private ReadOnly Console As New ConsoleListener
    Private ReadOnly Tab As TabPage
    Private ReadOnly Since As Integer
    Private ReadOnly OldTanks As Object() = CType(Tanks.Clone(), Object())

    Public Sub New(App As AppFixture)
        Me.App = App
        m = App.Main
        Tab = App.Run(Function() m.MainTab.SelectedTab)
        Since = App.Run(Function() m.ListBox1.Items.Count)
        App.Run(Sub()
                    m.txtIP.Text = "127.0.0.1"
                    m.TxtPort.Text = CStr(AppFixture.ConsolePort)
                    m.MainTab.SelectedTab = m.TCP_Cliend
                End Sub)
    End Sub

    Private Sub Tick(Box As CheckBox, Value As Boolean)
        App.Run(Sub() Box.Checked = Value)
    End Sub

    'The status strip, TerminalForm and the log (since the test began) show the link Online or Offline.
    Private Function Shows(Online As Boolean) As Boolean
        Return AppFixture.Eventually(Function() State().StartsWith("Conected with server!/") = Online AndAlso State().EndsWith(If(Online, "/Online", "/Offline")), 10) AndAlso
            Logged(If(Online, "Conected with server!", "Lost connection with server"))
    End Function

    Private Function Logged(Text As String) As Boolean
        Return App.WaitFor(Function() m.ListBox1.Items.Cast(Of String).Skip(Since).Any(Function(l) l.Contains(Text)))
    End Function

    Private Function Connected() As Boolean
        Return Console.Got(Hello) AndAlso Shows(True)
    End Function

    Private Sub Connect()
        Tick(m.CheckTCPCliect, True)
        Assert.True(Connected())
    End Sub

    Private Sub Click(Button As Button)
        App.Run(Sub() Button.PerformClick())
    End Sub

    Private Function State() As String
        Return App.Run(Function() m.ToolStripStatusLabel2.Text & "/" & RFID_terminal.My.MyProject.Forms.TerminalForm.LabelState.Text)
    End Function

    Private Function DeviceSaidAfter(Start As Integer, Text As String, Seconds As Double) As Boolean
        Return AppFixture.Eventually(Function()
                                         SyncLock App.DeviceLines
                                             Return App.DeviceLines.Skip(Start).Any(Function(l) l.Contains(Text))
                                         End SyncLock
                                     End Function, Seconds)
    End Function

    <Fact>
    Public Sub TickingOrButtonsConnectAndDisconnect()
        Connect()
        Tick(m.CheckTCPCliect, False)
        Assert.True(Shows(False))
        Click(m.btnconnect)
        Assert.True(AppFixture.Eventually(Function() Console.Connections = 2, 5) AndAlso Shows(True))
        Click(m.btndisconnect)
        Assert.True(AppFixture.Eventually(Function() State().EndsWith("/Offline"), 5))
        Assert.True(App.Run(Function() m.btnconnect.Enabled))
    End Sub

    <Fact>
    Public Sub ConnectingAgainRightAfterADisconnectStaysOnline()
        Connect()
        Tick(m.CheckTCPCliect, False)
        Tick(m.CheckTCPCliect, True)
        Assert.True(AppFixture.Eventually(Function() Console.Connections = 2, 5))
        Thread.Sleep(1000)
        Assert.Equal("Conected with server!/Online", State())
        Assert.True(Console.Got("|ping ", 5))
        Console.Send("ping 42")
        Assert.True(App.WaitFor(Function() m.Received_Ping = "ping 42" AndAlso m.Auto_Ping))
    End Sub

    <Fact>
    Public Sub HelloHasPasswordOnlyWithCheckPasswordAndIsXmlWithCheckPointCheck()
        App.Run(Sub() m.TextPassword.Text = "pw1")
        Click(m.btnconnect)
        Assert.True(Connected())
        Click(m.btndisconnect)
        Tick(m.CheckPassword, True)
        Click(m.btnconnect)
        Assert.True(Console.Got("|<connect><password>pw1</password><application>RFID Termilal</application></connect>|"))
        Click(m.btndisconnect)
        Tick(m.CheckPointCheck, True)
        Click(m.btnconnect)
        Assert.True(Console.Got("<Password>pw1</Password>"))
        Dim Xml = Console.Text.Substring(Console.Text.LastIndexOf("|") + 1)
        Assert.Contains("<application>RFID Termilal</application>", Xml)
        Assert.Contains("<Password_enable>true</Password_enable>", Xml)
    End Sub

    <Fact>
    Public Sub UnansweredPingsOrAClosedLinkShowOfflineAndConnectAgain()
        Connect()
        Console.Client.Close()
        Assert.True(Shows(False))
        App.Run(Sub() m.TimerOnline.Interval = 200)
        Assert.True(AppFixture.Eventually(Function() Console.Connections >= 2, 10))
        Assert.True(Console.Got("ping "))
        Assert.True(AppFixture.Eventually(Function() Console.Connections >= 3 AndAlso Console.Closed >= 2, 10))
        Assert.True(Shows(True))
    End Sub

    <Fact>
    Public Sub OutputSetsShowsAndAfterTimeoutClearsReaderOutputs()
        App.Run(Sub()
                    m.ComboLEDOut.SelectedIndex = 0
                    m.IndicatorGreen.Image = RFID_terminal.My.Resources.ledCornerGray
                    m.OutLED1.Image = RFID_terminal.My.Resources.ledCornerGray
                End Sub)
        Connect()
        Dim Start = App.DeviceLines.Count
        Console.Send(Output)
        Assert.True(DeviceSaidAfter(Start, "reader 01 outputs 0x11", 5))
        Assert.True(App.WaitFor(Function() AppFixture.LedColor(m.IndicatorGreen.Image) = AppFixture.Green AndAlso
            AppFixture.LedColor(m.OutLED1.Image) = AppFixture.Green AndAlso AppFixture.LedColor(m.OutLED2.Image) <> AppFixture.Green))
        Assert.False(DeviceSaidAfter(Start, "reader 01 outputs 0x00", 0.5))
        Assert.True(DeviceSaidAfter(Start, "reader 01 outputs 0x00", 5))
    End Sub

    <Fact>
    Public Sub PricesFillTanksAndReadingGoesOnAfterABadOrSplitMessage()
        Connect()
        Console.Send("<output><reader>1</reader>")
        Assert.True(Logged("[XML Instruction]"))
        Dim Part = System.Text.Encoding.UTF8.GetBytes("<prices><tank1>1.459</tank1><tank3>1.2")
        Console.Client.GetStream.Write(Part, 0, Part.Length)
        Thread.Sleep(300)
        Console.Send("99</tank3></prices>|ping 07")
        Assert.True(App.WaitFor(Function() m.Received_Ping = "ping 07"))
        Assert.Equal("1.459", Tanks(1))
        Assert.Equal("1.299", Tanks(3))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        App.Run(Sub()
                    m.TimerOnline.Interval = 3000
                    m.CheckPassword.Checked = False
                    m.CheckPointCheck.Checked = False
                    m.TextPassword.Text = ""
                    m.CheckTCPCliect.Checked = False
                End Sub)
        App.WaitFor(Function() Not m.BackgroundWorker2.IsBusy)
        App.CallHandler("btndisconnect_Click", m, EventArgs.Empty)
        App.Run(Sub() m.MainTab.SelectedTab = Tab)
        Console.Dispose()
        Array.Copy(OldTanks, Tanks, OldTanks.Length)
    End Sub
End Class
