Imports System.Net
Imports System.Net.Sockets

'USB converters, reader settings, LED signs, data monitor.
<Collection("App")>
Public Class UsbTests
    Inherits AppTestBase

    ''' <summary>
    ''' The bus counts as open only when a terminal handle exists and the USB status image is green.
    ''' Tests wait on this after every start or reset.
    ''' </summary>
    Private Function BusOpen() As Boolean
        Return lngHandle_terminal <> Nothing AndAlso AppFixture.LedColor(m.ToolStripUSB.Image) = AppFixture.Green
    End Function

    'Clicks Button and returns what the status bar says then.
    Private Function Click(Button As Button) As String
        ' The label is blanked first, so the text returned is the click's own message and not a
        ' leftover one.
        App.Run(Sub() m.ToolStripStatusLabel1.Text = "")
        App.Click(Button)
        Return App.Run(Function() m.ToolStripStatusLabel1.Text)
    End Function

    Private Function TestReader(Address As String) As String
        App.Run(Sub() m.TextBox_Addr.Text = Address)
        Return Click(m.Button_Test)
    End Function

    <Fact>
    Public Sub ConvertersOpenAndReopenAfterUnplugOrReset()
        Assert.True(App.WaitFor(AddressOf BusOpen))
        Assert.True(App.Logged("RFID Reader device connected"))
        ' The log count is taken before the devices stop and handed to the disconnect check that
        ' follows.
        Dim logs = App.Run(Function() m.ListBox1.Items.Count)
        App.StopDevices()
        Try
            Assert.True(App.Logged("[USB Converter]  Disonnected", 10, logs))
            Assert.True(App.WaitFor(Function() lngHandle_terminal = Nothing AndAlso AppFixture.LedColor(m.ToolStripUSB.Image) = AppFixture.Red))
        Finally
            App.StartDevices()
        End Try
        Assert.True(App.WaitFor(AddressOf BusOpen))
        Assert.True(App.Run(Function()
                                ' The handle is copied before the click because the reset sets
                                ' lngHandle_terminal to Nothing. A non-zero FT_GetQueueStatus on
                                ' the old handle shows it no longer works.
                                Dim handle = CLng(lngHandle_terminal)
                                Click(m.ButtonReset)
                                Return FT_GetQueueStatus(handle, 0) <> 0 AndAlso lngHandle_terminal = Nothing AndAlso AppFixture.LedColor(m.ToolStripUSB.Image) = AppFixture.Red
                            End Function))
        Assert.True(App.WaitFor(AddressOf BusOpen))
    End Sub

    'Answers the "Warning!" box with Yes.
    Private Function SetReader(Address As String, NewAddress As String, Timeout As String) As String
        App.Run(Sub()
                    m.TextBox_Addr.Text = Address
                    m.TextNewAddr.Text = NewAddress
                    m.TextNewTimeout.Text = Timeout
                    m.ToolStripStatusLabel1.Text = ""
                End Sub)
        ' The confirmation box is answered by pressing its button whose text contains "Yes".
        App.ClickAndAnswer(m.Button_Set_Reader, Sub(box) box.Controls.OfType(Of Button).First(Function(b) b.Text.Contains("Yes")).PerformClick())
        Return App.Run(Function() m.ToolStripStatusLabel1.Text)
    End Function

    <Fact>
    Public Sub SetReaderChangesAddressAndTimeout()
        Assert.Equal("Response OK!", SetReader("2", "5", "5"))
        Assert.True(App.DeviceSaid("reader 02 address 05 timeout 5"))
        ' With no address the status stays empty.
        Assert.Equal("", SetReader("", "5", "5"))
        ' Reader 5 is set back to address 2 with timeout 20, so other tests find it where they
        ' expect.
        SetReader("5", "2", "20") 'back
    End Sub

    'Returns the button's colour after a click for the sign at Address.
    Private Function Sign(Button As Button, Address As String, Optional NewAddress As String = "") As Color
        App.Run(Sub()
                    m.TextBoxAdd.Text = Address
                    m.TextBoxNewAdd.Text = NewAddress
                    ' The colour is reset first, so the colour returned is the one the click sets.
                    Button.BackColor = SystemColors.Control
                End Sub)
        App.Click(Button)
        Return App.Run(Function() Button.BackColor)
    End Function

    <Fact>
    Public Sub SignTestShowsReplyAndSetGivesNewAddress()
        Assert.Equal(Color.SpringGreen, Sign(m.ButtonTestDisplay, "21"))
        Assert.StartsWith(Chr(2) & "U21P", App.Run(Function() m.TextBoxTest.Text))
        Assert.Equal(Color.Red, Sign(m.ButtonTestDisplay, "9"))
        Assert.Equal(Color.SpringGreen, Sign(m.ButtonSetDisplay, "22", "23"))
        Assert.True(App.DeviceSaid("sign 22 address 23"))
        Sign(m.ButtonSetDisplay, "23", "22") 'back
    End Sub

    <Fact>
    Public Sub DataMonitorShowsPacketsAsHexUntilUnticked()
        App.Tick(True, m.CheckDataMonitor)
        Assert.Equal("Response OK!", TestReader("1"))
        Assert.Equal("01 55 AA 30 31 A1 04 2C BC", App.Run(Function() m.LabelDataOut.Text)) 'poll 01 and its CRC
        Dim read = App.Run(Function() m.LabelDataIn.Text) '17 bytes from reader 01
        ' Hex bytes take two digits each, with one space between them, so 17 bytes make 17 * 3 - 1
        ' = 50 characters.
        Assert.True(read.StartsWith("02 55 30 31 ") AndAlso read.Length = 17 * 3 - 1, read)
        App.Tick(False, m.CheckDataMonitor)
        Assert.Equal("", App.Run(Function() m.LabelDataOut.Text & m.LabelDataIn.Text))
    End Sub

    'Plays the bus device itself: Button_Test's poll (9 bytes) gets Reply.
    Private Function Answer(Link As TcpClient, Reply As String) As String
        Dim device = Task.Run(Sub()
                                  ' The device reads the whole 9-byte poll before it writes, so
                                  ' the reply always follows the request. Link.ReceiveTimeout
                                  ' bounds the wait.
                                  Dim request = New BinaryReader(Link.GetStream).ReadBytes(9)
                                  Link.GetStream.Write(Reply.Select(Function(c) CByte(Asc(c))).ToArray, 0, Reply.Length)
                              End Sub)
        Dim said = TestReader("1")
        ' Waiting on the task makes sure the reply was sent and raises any error from the device
        ' side.
        device.Wait()
        Return said
    End Function

    <Fact>
    Public Sub TestAnswersOnlyWhereAReaderIsAndAReplyWithWrongCrcIsRefused()
        Assert.Equal("No response...", TestReader("7"))
        ' The app connects to this loopback listener at BusPort instead of the running devices, so
        ' the test controls every byte the reader answers.
        Dim bus As New TcpListener(IPAddress.Loopback, AppFixture.BusPort)
        Dim link As TcpClient = Nothing
        App.StopDevices()
        bus.Start()
        Try
            App.Click(m.ButtonReset)
            Assert.True(App.WaitFor(Function() lngHandle_terminal <> Nothing))
            While bus.Pending 'the last connection is the open one
                link = bus.AcceptTcpClient()
            End While
            link.ReceiveTimeout = 5000
            ' The reply is STX, "U01N" and ten zeros, 15 characters in all. Its CRC is then
            ' appended high byte first, giving the 17 bytes a reader returns.
            Dim reply = Chr(2) & "U01N0000000000", crc = Generate_CRC(reply)
            reply &= Chr(crc >> 8) & Chr(crc And 255)
            Assert.Equal("Response OK!", Answer(link, reply))
            ' The first 16 characters are kept and the lowest bit of the last CRC byte is flipped,
            ' so the CRC no longer matches and the reply is refused.
            Assert.Equal("No response...", Answer(link, reply.Substring(0, 16) & Chr(Asc(reply(16)) Xor 1)))
        Finally
            ' The link and listener are closed and the devices restarted. Another reset then
            ' reconnects the app to the real bus before the next test.
            link?.Close()
            bus.Stop()
            App.StartDevices()
            App.Click(m.ButtonReset)
            Assert.True(App.WaitFor(AddressOf BusOpen))
        End Try
    End Sub
End Class
