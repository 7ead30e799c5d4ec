Imports System.Net
Imports System.Net.Sockets

'Issue 3: the USB converters, reader settings, LED signs and the data monitor.
<Collection("App")>
Public Class UsbTests
    Implements IDisposable
    Private ReadOnly App As AppFixture
    Private ReadOnly m As FrmMain
    Private ReadOnly Tab As TabPage

    Public Sub New(App As AppFixture)
        Me.App = App
        m = App.Main
        Tab = App.Run(Function() m.MainTab.SelectedTab)
    End Sub

    Private Function Lit(Led As Image, Colour As Color) As Boolean
        Return AppFixture.LedColor(Led) = Colour
    End Function

    Private Function BusOpen() As Boolean
        Return lngHandle_terminal <> Nothing AndAlso Lit(m.ToolStripUSB.Image, AppFixture.Green)
    End Function

    'Clicks a button on its tab (it clicks only while shown) and returns what the status bar says then.
    Private Function Click(Button As Button) As String
        Dim page = Button.Parent
        While TypeOf page IsNot TabPage
            page = page.Parent
        End While
        m.MainTab.SelectedTab = page
        m.ToolStripStatusLabel1.Text = ""
        Button.PerformClick()
        Return m.ToolStripStatusLabel1.Text
    End Function

    Private Function TestReader(Address As String) As String
        Return App.Run(Function()
                           m.TextBox_Addr.Text = Address
                           Return Click(m.Button_Test)
                       End Function)
    End Function

    Private Shared Function WithCrc(Packet As String) As String
        Dim crc = Generate_CRC(Packet)
        Return Packet & Chr(crc >> 8) & Chr(crc And 255)
    End Function

    <Fact>
    Public Sub ConvertersOpenAndReopenAfterUnplug()
        Assert.True(App.WaitFor(AddressOf BusOpen))
        Assert.True(App.Logged("RFID Reader device connected"))
        Dim logs = App.Run(Function() m.ListBox1.Items.Count)
        App.StopDevices()
        Try
            Assert.True(App.WaitFor(Function() m.ListBox1.Items.Cast(Of String).Skip(logs).Any(Function(l) l.EndsWith("[USB Converter]  Disonnected"))))
            Assert.True(App.WaitFor(Function() lngHandle_terminal = Nothing AndAlso Lit(m.ToolStripUSB.Image, AppFixture.Red)))
        Finally
            App.StartDevices()
        End Try
        Assert.True(App.WaitFor(AddressOf BusOpen))
        App.Run(Sub() m.CheckOfficeRFID.Checked = True)
        Assert.True(App.WaitFor(Function() lngHandle_InReader <> Nothing AndAlso Lit(m.InReaderLED.Image, AppFixture.Green)))
        App.Run(Sub() m.CheckOfficeRFID.Checked = False)
        Assert.True(App.Run(Function() lngHandle_InReader = Nothing AndAlso Lit(m.InReaderLED.Image, AppFixture.Red)))
        Assert.True(App.DeviceSaid("desk closed"))
    End Sub

    'Another thread answers the "Warning!" box with Yes while the click waits on it.
    Private Function SetReader(Address As String, NewAddress As String, Timeout As String) As String
        Dim yes = Task.Run(Function() AppFixture.Eventually(
            Function() App.Run(Function()
                                   Dim box = Application.OpenForms.Cast(Of Form).FirstOrDefault(Function(f) f.Text = "Warning!")
                                   box?.Controls.OfType(Of Button).First(Function(b) b.Text.Contains("Yes")).PerformClick()
                                   Return box IsNot Nothing
                               End Function), 5))
        Dim said = App.Run(Function()
                               m.TextBox_Addr.Text = Address
                               m.TextNewAddr.Text = NewAddress
                               m.TextNewTimeout.Text = Timeout
                               Return Click(m.Button_Set_Reader)
                           End Function)
        Assert.True(yes.Result, "no Warning! box")
        Return said
    End Function

    <Fact>
    Public Sub SetReaderChangesAddressAndTimeout()
        Assert.Equal("Response OK!", SetReader("2", "5", "5"))
        Assert.True(App.DeviceSaid("reader 02 address 05 timeout 5"))
        Assert.Equal("Response OK!", SetReader("5", "2", "20"))
        Assert.True(App.DeviceSaid("reader 05 address 02 timeout 20"))
    End Sub

    <Fact>
    Public Sub TestAnswersOnlyWhereAReaderIs()
        Assert.Equal("Response OK!", TestReader("1"))
        Assert.Equal("No response...", TestReader("7"))
    End Sub

    <Fact>
    Public Sub ResetClosesConvertersAndTimerReopensThem()
        Assert.True(App.WaitFor(AddressOf BusOpen))
        Assert.True(App.Run(Function()
                                Dim handle = CLng(lngHandle_terminal), waiting = 0
                                Click(m.ButtonReset)
                                Return FT_GetQueueStatus(handle, waiting) <> 0 AndAlso lngHandle_terminal = Nothing AndAlso Lit(m.ToolStripUSB.Image, AppFixture.Red)
                            End Function))
        Assert.True(App.WaitFor(AddressOf BusOpen))
    End Sub

    'Clicks a sign button for the sign at Address and returns the button's colour.
    Private Function Sign(Button As Button, Address As String, Optional NewAddress As String = "") As Color
        Return App.Run(Function()
                           m.TextBoxAdd.Text = Address
                           m.TextBoxNewAdd.Text = NewAddress
                           Button.BackColor = SystemColors.Control
                           Click(Button)
                           Return Button.BackColor
                       End Function)
    End Function

    <Fact>
    Public Sub SignTestShowsReplyAndSetGivesNewAddress()
        Assert.Equal(Color.SpringGreen, Sign(m.ButtonTestDisplay, "21"))
        Assert.StartsWith(Chr(2) & "U21P", App.Run(Function() m.TextBoxTest.Text))
        Assert.Equal(Color.Red, Sign(m.ButtonTestDisplay, "9"))
        Assert.Equal(Color.SpringGreen, Sign(m.ButtonSetDisplay, "22", "23"))
        Assert.True(App.DeviceSaid("sign 22 address 23"))
        Assert.Equal(Color.SpringGreen, Sign(m.ButtonSetDisplay, "23", "22"))
        Assert.True(App.DeviceSaid("sign 23 address 22"))
    End Sub

    <Fact>
    Public Sub DataMonitorShowsPacketsAsHexUntilUnticked()
        App.Run(Sub() m.CheckDataMonitor.Checked = True)
        Try
            Assert.Equal("Response OK!", TestReader("1"))
            Assert.Equal("01 55 AA 30 31 A1 04 2C BC", App.Run(Function() m.LabelDataOut.Text)) 'poll 01 and its CRC
            Dim read = App.Run(Function() m.LabelDataIn.Text) '17 bytes from reader 01
            Assert.True(read.StartsWith("02 55 30 31 ") AndAlso read.Length = 17 * 3 - 1, read)
        Finally
            App.Run(Sub() m.CheckDataMonitor.Checked = False)
        End Try
        Assert.Equal("", App.Run(Function() m.LabelDataOut.Text & m.LabelDataIn.Text))
    End Sub

    'Plays the bus device itself: Button_Test's poll (9 bytes) gets Reply.
    Private Function Answer(Link As TcpClient, Reply As String) As String
        Dim device = Task.Run(Sub()
                                  Dim request(8) As Byte, n = 0
                                  While n < 9
                                      n += Link.GetStream.Read(request, n, 9 - n)
                                  End While
                                  Link.GetStream.Write(Reply.Select(Function(c) CByte(Asc(c))).ToArray, 0, Reply.Length)
                              End Sub)
        Dim said = TestReader("1")
        device.Wait()
        Return said
    End Function

    <Fact>
    Public Sub ReplyWithWrongCrcIsRefused()
        Dim bus As New TcpListener(IPAddress.Loopback, AppFixture.BusPort)
        Dim link As TcpClient = Nothing
        App.StopDevices()
        bus.Start()
        Try
            App.Run(Function() Click(m.ButtonReset))
            Assert.True(App.WaitFor(Function() lngHandle_terminal <> Nothing))
            While bus.Pending 'the last connection is the open one
                link = bus.AcceptTcpClient()
            End While
            link.ReceiveTimeout = 5000
            Dim reply = WithCrc(Chr(2) & "U01N0000000000")
            Assert.Equal("Response OK!", Answer(link, reply))
            Assert.Equal("No response...", Answer(link, reply.Substring(0, 16) & Chr(Asc(reply(16)) Xor 1)))
        Finally
            link?.Close()
            bus.Stop()
            App.StartDevices()
            App.Run(Function() Click(m.ButtonReset))
            Assert.True(App.WaitFor(AddressOf BusOpen))
        End Try
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        App.Run(Sub() m.MainTab.SelectedTab = Tab)
    End Sub
End Class
