Imports System.Net
Imports System.Net.Sockets

'Scanning sends cards and keys to the console; the desk reader; the Fuelomat branch.
<Collection("App")>
Public Class ScanTests
    Inherits AppTestBase
    Implements IDisposable
    Private ReadOnly Console As New ConsoleListener

    Public Sub New()
        ' Each test starts with the console link up, confirmed by the green console LED.
        App.Click(m.btnconnect)
        Assert.True(App.WaitFor(Function() AppFixture.LedColor(m.ToolStripConsole.Image) = AppFixture.Green))
    End Sub

    Private Function Key(Reader As Integer, Value As String) As String
        ' The key message the console receives, ending with the "|" end mark.
        Return "<key><reader>" & Reader & "</reader><value>" & Value & "</value></key>|"
    End Function

    <Fact>
    Public Sub CardSentOnceWhileItStaysAndKeyByNameAndMultiReaderPollsTickedReadersOnly()
        ' The reader box labelled "2" in GroupReaders.
        Dim second = App.Run(Function() m.GroupReaders.Controls.OfType(Of CheckBox).First(Function(b) b.Text = "2"))
        App.Tick(True, m.CheckDataMonitor, m.CheckScanEnable)
        App.DeviceSay("card 1 0000001234")
        Assert.True(Console.Got(Key(1, "0000001234")))
        Assert.True(App.Logged("[Reader 1]  0000001234"))
        Thread.Sleep(2500) 'the card stays two seconds
        ' Splitting on the key leaves one piece more than it has matches, so a single piece after
        ' the first means the card was sent once.
        Assert.Single(Split(Console.Text, Key(1, "0000001234")).Skip(1))
        App.DeviceSay("key 1 19")
        ' Key code 19 is sent by name, as "Enter".
        Assert.True(Console.Got(Key(1, "Enter")))
        ' With the data monitor ticked, LabelDataIn shows the raw bytes read from the reader.
        Assert.True(App.WaitFor(Function() m.LabelDataIn.Text.StartsWith("02 55 30 31")))
        App.Tick(True, m.CheckMultiReader, second)
        App.DeviceSay("key 1 5")
        App.DeviceSay("card 2 0000002222")
        Assert.True(Console.Got(Key(2, "0000002222")))
        Thread.Sleep(500)
        ' With multi-reader on and only reader 2 ticked, reader 1's key is not sent.
        Assert.DoesNotContain(Key(1, "5"), Console.Text)
        App.Tick(False, m.CheckMultiReader, second) 'reader 1 alone
        ' With multi-reader off, reader 1 is polled again and its pending key 5 arrives.
        Assert.True(Console.Got(Key(1, "5")))
    End Sub

    <Fact>
    Public Sub DeskReaderCardGoesAsReaderOne()
        App.Tick(True, m.CheckOfficeRFID)
        Assert.True(App.WaitFor(Function() lngHandle_InReader <> Nothing AndAlso AppFixture.LedColor(m.InReaderLED.Image) = AppFixture.Green))
        App.DeviceSay("desk 0000005678")
        ' A card at the desk reader reaches the console as reader 1.
        Assert.True(Console.Got(Key(1, "0000005678")))
        App.Tick(False, m.CheckOfficeRFID)
        Assert.True(App.Run(Function() lngHandle_InReader = Nothing AndAlso AppFixture.LedColor(m.InReaderLED.Image) = AppFixture.Red))
        ' Unticking closes the desk reader, and the stub reports it closed.
        Assert.True(App.DeviceSaid("desk closed"))
    End Sub

    'Nothing opens the Fuelomat converter: the test opens the third one and plays its far side.
    <Fact>
    Public Sub FuelomatBytesGoToFueloBuffer()
        ' Listens on PortBase + 5 as the far side of converter index 2, the third one.
        Dim far As New TcpListener(IPAddress.Loopback, AppFixture.PortBase + 5)
        Dim handle As Long
        far.Start()
        Try
            Assert.True(InitFTDI(2, 100, 9600))
            Assert.Equal("FT_OK", OpenDeviceNr(2, handle))
            ' InitFTDI connects once and is dropped first; OpenDeviceNr's connection is the one
            ' kept.
            far.AcceptTcpClient().Close() 'InitFTDI's
            Using link = far.AcceptTcpClient()
                App.Run(Sub()
                            m.FueloBuffer = ""
                            lngHandle_Fulomat = CStr(handle)
                        End Sub)
                ' These bytes should appear in FueloBuffer as the text "w%".
                link.GetStream.Write({119, 37}, 0, 2)
                Assert.True(App.WaitFor(Function() m.FueloBuffer = "w%"))
            End Using
        Finally
            ' The handle is cleared and BackgroundWorker1 is let finish before the device is
            ' closed.
            App.Run(Sub() lngHandle_Fulomat = Nothing)
            App.WaitFor(Function() Not m.BackgroundWorker1.IsBusy)
            CloseDevice(handle)
            App.Run(Sub() m.FueloBuffer = Nothing)
            far.Stop()
        End Try
    End Sub

    <Fact>
    Public Sub Button2SendsTestKey()
        App.Run(Sub()
                    m.TextTest.Text = "FMT0000000042"
                    m.TextIDTest.Text = "3"
                End Sub)
        ' Button2 sends TextTest's text as a key from the reader number in TextIDTest.
        App.Click(m.Button2)
        App.Run(Sub() m.TextTest.Text = "")
        Assert.True(Console.Got(Key(3, "FMT0000000042")))
        ' The log shows the message without its "|" end mark.
        Assert.True(App.Logged("Sent " & Key(3, "FMT0000000042").TrimEnd("|"c)))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Unticks every box these tests tick, then disconnects, so the next class starts idle.
        App.Tick(False, m.CheckMultiReader, m.CheckScanEnable, m.CheckDataMonitor, m.CheckOfficeRFID)
        App.Click(m.btndisconnect)
        Console.Dispose()
    End Sub
End Class
