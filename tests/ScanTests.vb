Imports System.Net
Imports System.Net.Sockets

'Issue 4: reader scanning sends cards and keys to the console; the desk reader and the Fuelomat branch.
<Collection("App")>
Public Class ScanTests
    Implements IDisposable
    Private ReadOnly App As AppFixture
    Private ReadOnly m As FrmMain
    Private ReadOnly Console As New ConsoleListener
    Private ReadOnly Saved() As Object

    Public Sub New(App As AppFixture)
        Me.App = App
        m = App.Main
        Saved = App.Run(Function() New Object() {m.MainTab.SelectedTab, m.txtIP.Text, m.TxtPort.Text})
        App.Run(Sub()
                    m.txtIP.Text = "127.0.0.1"
                    m.TxtPort.Text = CStr(AppFixture.ConsolePort)
                    m.MainTab.SelectedTab = m.TCP_Cliend
                    m.btnconnect.PerformClick()
                End Sub)
        Assert.True(App.WaitFor(Function() AppFixture.LedColor(m.ToolStripConsole.Image) = AppFixture.Green))
    End Sub

    Private Function Key(Reader As Integer, Value As String) As String
        Return "<key><reader>" & Reader & "</reader><value>" & Value & "</value></key>|"
    End Function

    Private Sub Tick(Value As Boolean, ParamArray Boxes() As CheckBox)
        App.Run(Sub()
                    For Each box In Boxes
                        box.Checked = Value
                    Next
                End Sub)
    End Sub

    <Fact>
    Public Sub CardSentOnceWhileItStaysAndKeyByName()
        Tick(True, m.CheckDataMonitor, m.CheckScanEnable)
        Try
            App.DeviceSay("card 1 0000001234")
            Assert.True(Console.Got(Key(1, "0000001234")))
            Assert.True(App.Logged("[Reader 1]  0000001234"))
            Thread.Sleep(2500) 'the card stays two seconds
            Assert.Single(Split(Console.Text, Key(1, "0000001234")).Skip(1))
            App.DeviceSay("key 1 19")
            Assert.True(Console.Got(Key(1, "Enter")))
            Assert.True(App.WaitFor(Function() m.LabelDataIn.Text.StartsWith("02 55 30 31")))
        Finally
            Tick(False, m.CheckScanEnable, m.CheckDataMonitor)
        End Try
    End Sub

    <Fact>
    Public Sub MultiReaderPollsTickedReadersOnly()
        Dim second = App.Run(Function() m.GroupReaders.Controls.OfType(Of CheckBox).First(Function(b) b.Text = "2"))
        Tick(True, m.CheckMultiReader, second, m.CheckScanEnable)
        Try
            App.DeviceSay("key 1 5")
            App.DeviceSay("card 2 0000002222")
            Assert.True(Console.Got(Key(2, "0000002222")))
            Thread.Sleep(500)
            Assert.DoesNotContain(Key(1, "5"), Console.Text)
            Tick(False, m.CheckMultiReader) 'reader 1 alone
            Assert.True(Console.Got(Key(1, "5")))
        Finally
            Tick(False, m.CheckMultiReader, second, m.CheckScanEnable)
        End Try
    End Sub

    <Fact>
    Public Sub DeskReaderCardGoesAsReaderOne()
        Tick(True, m.CheckOfficeRFID)
        Try
            Assert.True(App.WaitFor(Function() lngHandle_InReader <> Nothing))
            App.DeviceSay("desk 0000005678")
            Assert.True(Console.Got(Key(1, "0000005678")))
        Finally
            Tick(False, m.CheckOfficeRFID)
        End Try
    End Sub

    'Nothing in the program opens the Fuelomat converter: the test opens the third one and plays its far side.
    <Fact>
    Public Sub FuelomatBytesGoToFueloBuffer()
        Dim far As New TcpListener(IPAddress.Loopback, AppFixture.PortBase + 5)
        Dim handle As Long
        far.Start()
        Try
            Assert.True(InitFTDI(2, 100, 9600))
            Assert.Equal("FT_OK", OpenDeviceNr(2, handle))
            far.AcceptTcpClient().Close() 'InitFTDI's
            Using link = far.AcceptTcpClient()
                App.Run(Sub()
                            m.FueloBuffer = ""
                            lngHandle_Fulomat = CStr(handle)
                        End Sub)
                link.GetStream.Write({119, 37}, 0, 2)
                Assert.True(App.WaitFor(Function() m.FueloBuffer = "w%"))
            End Using
        Finally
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
                    m.MainTab.SelectedTab = m.Fuelomat
                    m.Button2.PerformClick()
                    m.TextTest.Text = ""
                End Sub)
        Assert.True(Console.Got(Key(3, "FMT0000000042")))
        Assert.True(App.Logged("Sent " & Key(3, "FMT0000000042").TrimEnd("|"c)))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        App.Run(Sub()
                    m.MainTab.SelectedTab = m.TCP_Cliend
                    m.btndisconnect.PerformClick()
                    m.MainTab.SelectedTab = CType(Saved(0), TabPage)
                    m.txtIP.Text = CStr(Saved(1))
                    m.TxtPort.Text = CStr(Saved(2))
                End Sub)
        Console.Dispose()
    End Sub
End Class
