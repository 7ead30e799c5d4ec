'The console link: connect, disconnect, pings, the console's instructions.
<Collection("App")>
Public Class ConsoleTests
    Inherits AppTestBase
    Implements IDisposable

    ''' <summary>
    ''' The hello the application sends when there is no password; each message to the console ends
    ''' with "|", and the spellings are the application's own.
    ''' </summary>
    Private Const Hello = "<connect><application>RFID Termilal</application></connect>|"
    Private ReadOnly Console As New ConsoleListener
    ''' <summary>
    ''' A field initializer, so it is read when each test starts; Shows then ignores log lines older
    ''' than this test.
    ''' </summary>
    Private ReadOnly Since As Integer = App.Run(Function() m.ListBox1.Items.Count) 'the test's first log line

    'The status strip, TerminalForm and the log show the link Online or Offline.
    Private Function Shows(Online As Boolean) As Boolean
        ' Online requires the status strip to start with "Conected with server!" and
        ' TerminalForm's label to say Online, plus the matching log line after Since, each within
        ' 10 seconds; Offline requires the reverse.
        Return AppFixture.Eventually(Function() State().StartsWith("Conected with server!/") = Online AndAlso State().EndsWith(If(Online, "/Online", "/Offline")), 10) AndAlso
            App.Logged(If(Online, "Conected with server!", "Lost connection with server"), 10, Since)
    End Function

    Private Sub Connect()
        App.Tick(True, m.CheckTCPCliect)
        Assert.True(Console.Got(Hello) AndAlso Shows(True))
    End Sub

    Private Function State() As String
        ' Gives "strip/terminal label", for example "Conected with server!/Online".
        Return App.Run(Function() m.ToolStripStatusLabel2.Text & "/" & RFID_terminal.My.MyProject.Forms.TerminalForm.LabelState.Text)
    End Function

    <Fact>
    Public Sub ConnectingAgainRightAfterADisconnectStaysOnlineAndButtonsConnectAndDisconnect()
        Connect()
        App.Tick(False, m.CheckTCPCliect)
        App.Tick(True, m.CheckTCPCliect)
        Assert.True(AppFixture.Eventually(Function() Console.Connections = 2, 5))
        ' A late effect of the quick untick would show as Offline within this second.
        Thread.Sleep(1000)
        Assert.Equal("Conected with server!/Online", State())
        Assert.True(Console.Got("|ping "))
        Console.Send("ping 42")
        ' The console's ping should come back in Received_Ping and set Auto_Ping.
        Assert.True(App.WaitFor(Function() m.Received_Ping = "ping 42" AndAlso m.Auto_Ping))
        App.Tick(False, m.CheckTCPCliect)
        Assert.True(Shows(False))
        App.Click(m.btnconnect)
        Assert.True(AppFixture.Eventually(Function() Console.Connections = 3, 5) AndAlso Shows(True))
        App.Click(m.btndisconnect)
        Assert.True(AppFixture.Eventually(Function() State().EndsWith("/Offline"), 5))
        ' After a disconnect, the connect button is usable again.
        Assert.True(App.Run(Function() m.btnconnect.Enabled))
    End Sub

    <Fact>
    Public Sub HelloHasPasswordOnlyWithCheckPasswordAndIsXmlWithCheckPointCheck()
        ' The password is typed in, but CheckPassword is not ticked yet, so the first hello leaves
        ' it out.
        App.Run(Sub() m.TextPassword.Text = "pw1")
        App.Click(m.btnconnect)
        Assert.True(Console.Got(Hello) AndAlso Shows(True))
        App.Click(m.btndisconnect)
        App.Tick(True, m.CheckPassword)
        App.Click(m.btnconnect)
        Assert.True(Console.Got("|<connect><password>pw1</password><application>RFID Termilal</application></connect>|"))
        Assert.True(App.WaitFor(Function() Not m.BackgroundWorker2.IsBusy))
        App.Click(m.btndisconnect)
        App.Tick(True, m.CheckPointCheck)
        App.Click(m.btnconnect)
        Assert.True(Console.Got("<Password>pw1</Password>"))
        ' Takes the text after the last "|", which is the most recent hello, sent as XML once
        ' CheckPointCheck is ticked.
        Dim Xml = Console.Text.Substring(Console.Text.LastIndexOf("|") + 1)
        Assert.Contains("<application>RFID Termilal</application>", Xml)
        Assert.Contains("<Password_enable>true</Password_enable>", Xml)
    End Sub

    <Fact>
    Public Sub UnansweredPingsOrAClosedLinkShowOfflineAndConnectAgain()
        Connect()
        Console.Client.Close()
        Assert.True(Shows(False))
        ' A 200 ms interval makes reconnect attempts come quickly; Dispose puts 3000 back.
        App.Run(Sub() m.TimerOnline.Interval = 200)
        Assert.True(AppFixture.Eventually(Function() Console.Connections >= 2, 10))
        Assert.True(Console.Got("ping "))
        ' The console never answers the pings, so the application should drop the new link and
        ' connect yet again.
        Assert.True(AppFixture.Eventually(Function() Console.Connections >= 3 AndAlso Console.Closed >= 2, 10))
        Assert.True(Shows(True))
    End Sub

    <Fact>
    Public Sub OutputSetsShowsAndAfterTimeoutClearsReaderOutputs()
        Connect()
        Dim Start = App.DeviceLines.Count
        Dim Out = "<output><reader>1</reader><green>on</green><relay1>on</relay1><relay2>off</relay2><relay3>off</relay3><relay4>off</relay4><timeout>1</timeout></output>"
        Console.Send(Out)
        ' Replacing ">1</r" and ">1</t" changes only the reader and the timeout, giving reader 2
        ' with a 2-second timeout; relay1 stays untouched.
        Console.Send(Out.Replace(">1</r", ">2</r").Replace(">1</t", ">2</t"))
        Assert.True(App.DeviceSaid("reader 01 outputs 0x11", 5, Start))
        Assert.True(App.WaitFor(Function() AppFixture.LedColor(m.IndicatorGreen.Image) = AppFixture.Green AndAlso
            AppFixture.LedColor(m.OutLED1.Image) = AppFixture.Green AndAlso AppFixture.LedColor(m.OutLED2.Image) <> AppFixture.Green))
        ' Within half a second, the 1-second timeout has not run out, so reader 1 must not be
        ' cleared yet.
        Assert.False(App.DeviceSaid("reader 01 outputs 0x00", 0.5, Start))
        Assert.True(App.DeviceSaid("reader 01 outputs 0x00", 5, Start))
        ' Reader 2 is cleared too, once its longer timeout has passed.
        Assert.True(App.DeviceSaid("reader 02 outputs 0x00", 5, Start))
    End Sub

    <Fact>
    Public Sub PricesFillTanksAndReadingGoesOnAfterABadOrSplitMessage()
        Connect()
        ' A one-argument Send adds the "|" end mark, so this incomplete output goes out as a whole
        ' message that the application logs as an XML instruction.
        Console.Send("<output><reader>1</reader>")
        Assert.True(App.Logged("[XML Instruction]", 10, Since))
        ' An empty second argument sends no end mark, so the prices message arrives split across
        ' two sends.
        Console.Send("<prices><tank1>1.459</tank1><tank3>1.2", "")
        Thread.Sleep(300)
        Console.Send("99</tank3></prices>|ping 07")
        ' The ping travels behind the prices, so once it is read, the joined prices message has
        ' been handled.
        Assert.True(App.WaitFor(Function() m.Received_Ping = "ping 07"))
        Assert.Equal("1.459", Tanks(1))
        ' Tank 3's price is "1.2" from the first send joined with "99" from the second.
        Assert.Equal("1.299", Tanks(3))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        App.Run(Sub()
                    ' Puts back the interval and the boxes that these tests change, so the next
                    ' test starts from defaults.
                    m.TimerOnline.Interval = 3000
                    m.CheckPassword.Checked = False
                    m.CheckPointCheck.Checked = False
                    m.TextPassword.Text = ""
                    m.CheckTCPCliect.Checked = False
                End Sub)
        App.WaitFor(Function() Not m.BackgroundWorker2.IsBusy)
        ' Calls the handler directly, so the link is closed whatever state the buttons are in.
        App.CallHandler("btndisconnect_Click", m, EventArgs.Empty)
        Console.Dispose()
    End Sub
End Class
