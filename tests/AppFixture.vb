Imports System.Net
Imports System.Net.Sockets

'The program's window on its own UI thread; stubs/devices.py plays the reader bus and the desk reader.
Public Class AppFixture
    Implements IDisposable

    Public Shared ReadOnly Repo As String = Environment.GetEnvironmentVariable("RFID_REPO")
    ''' <summary>
    ''' With RFID_PORT_BASE unset the base is 7100, so the bus stub uses 7101, the desk reader 7102
    ''' and the console listener 7110.
    ''' </summary>
    Public Shared ReadOnly PortBase As Integer = CInt(If(Environment.GetEnvironmentVariable("RFID_PORT_BASE"), "7100"))
    Public Shared ReadOnly BusPort As Integer = PortBase + 1
    Public Shared ReadOnly ConsolePort As Integer = PortBase + 10

    ''' <summary>
    ''' The constructor sets this and AppTestBase reads it, so the fixture must exist before any
    ''' test class of the collection is built.
    ''' </summary>
    Public Shared Current As AppFixture
    Public Main As FrmMain
    Public Devices As Process
    Public ReadOnly DeviceLines As New List(Of String)

    Public Sub New()
        Current = Me
        ' The device stub is started first, so it is already running while the window loads.
        StartDevices()
        Main = StartWindow()
        ' Waits up to 15 s for lngHandle_terminal to be set, then points the window's port box at
        ' the port ConsoleListener listens on.
        Assert.True(WaitFor(Function() lngHandle_terminal <> Nothing, 15))
        Run(Sub() Main.TxtPort.Text = CStr(ConsolePort))
    End Sub

    'The window of a new run, on a new UI thread, after its Load.
    Public Shared Function StartWindow() As FrmMain
        Dim window As FrmMain = Nothing
        Dim ready As New ManualResetEventSlim
        Dim ui As New Thread(Sub()
                                 ' My.Forms default instances are held per thread, so each new UI
                                 ' thread gets its own FrmMain.
                                 window = RFID_terminal.My.MyProject.Forms.FrmMain
                                 AddHandler window.Shown, Sub() ready.Set()
                                 Application.Run(window)
                             End Sub)
        ' Windows Forms needs a single-threaded apartment; as a background thread, this one cannot
        ' keep the test process alive.
        ui.SetApartmentState(ApartmentState.STA)
        ui.IsBackground = True
        ui.Start()
        Assert.True(ready.Wait(30000))
        Return window
    End Function

    'Exits a window of StartWindow; waits until the bus converter is open again.
    Public Function EndRun(Window As FrmMain) As Boolean
        Window.Invoke(Sub() Window.ExitRFIDTerminal.PerformClick())
        ' The wait is polled through the fixture's own window with a throwaway RxBytes; a result
        ' of 0 means FT_OK for lngHandle_terminal.
        Return WaitFor(Function() FT_GetQueueStatus(lngHandle_terminal, 0) = 0, 15)
    End Function

    Public Sub StartDevices()
        Devices = StartStub("devices.py", "--bus-port " & BusPort & " --desk-port " & PortBase + 2 & " --readers 1,2 --signs 21,22", DeviceLines)
    End Sub

    Public Sub StopDevices()
        Devices.Kill()
        Devices.WaitForExit()
    End Sub

    Public Sub DeviceSay(Line As String)
        Devices.StandardInput.WriteLine(Line)
        Devices.StandardInput.Flush()
    End Sub

    'Since: the first line looked at.
    Public Function DeviceSaid(Text As String, Optional Seconds As Double = 5, Optional Since As Integer = 0) As Boolean
        Return Eventually(Function()
                              SyncLock DeviceLines
                                  ' Since skips earlier lines: with Since 3 the search starts at
                                  ' the fourth line, so a caller can pass the count it took before
                                  ' its own action.
                                  Return DeviceLines.Skip(Since).Any(Function(l) l.Contains(Text))
                              End SyncLock
                          End Function, Seconds)
    End Function

    Public Shared Function StartStub(Script As String, Arguments As String, Lines As List(Of String)) As Process
        ' -u turns off Python's output buffering, so each printed line reaches DeviceLines as soon
        ' as it is written; standard input stays open for DeviceSay.
        Dim info As New ProcessStartInfo("python3", "-u " & Path.Combine(Repo, "stubs", Script) & " " & Arguments) With {
            .UseShellExecute = False, .RedirectStandardInput = True, .RedirectStandardOutput = True}
        Dim stub = Process.Start(info)
        AddHandler stub.OutputDataReceived, Sub(s, e)
                                                SyncLock Lines
                                                    ' The lock is shared with DeviceSaid; a Nothing line
                                                    ' marks the end of the stream and is skipped.
                                                    If e.Data IsNot Nothing Then Lines.Add(e.Data)
                                                End SyncLock
                                            End Sub
        stub.BeginOutputReadLine()
        Thread.Sleep(700)
        Return stub
    End Function

    'Runs Work on the UI thread.
    Public Function Run(Of T)(Work As Func(Of T)) As T
        ' Invoke blocks until the UI thread has run Work; when called on the UI thread itself it
        ' runs Work at once, which is why Click can be used inside Run.
        Return CType(Main.Invoke(Work), T)
    End Function

    Public Sub Run(Work As Action)
        Main.Invoke(Work)
    End Sub

    'Clicks Button, showing its tab page while PerformClick runs.
    Public Sub Click(Button As Button)
        Run(Sub()
                Dim shown = Main.MainTab.SelectedTab
                ' PerformClick does nothing for a button that cannot be selected, as on a hidden
                ' page. First throws if Button is on no page, and the previous tab is restored
                ' afterwards.
                Main.MainTab.SelectedTab = Main.MainTab.TabPages.Cast(Of TabPage).First(Function(p) p.Contains(Button))
                Button.PerformClick()
                Main.MainTab.SelectedTab = shown
            End Sub)
    End Sub

    'Clicks Button; Answer gets the modal box that the click shows, from the box's message loop.
    Public Sub ClickAndAnswer(Button As Button, Answer As Action(Of Form))
        Run(Sub()
                ' Queued before the click, this runs once the modal box's message loop pumps
                ' messages; if no modal box appears it runs after the click, finds none, and
                ' Answer is never called.
                Main.BeginInvoke(Sub() Application.OpenForms.Cast(Of Form).Where(Function(f) f.Modal).ToList.ForEach(Answer))
                Click(Button)
            End Sub)
    End Sub

    Public Sub Tick(Value As Boolean, ParamArray Boxes() As CheckBox)
        Run(Sub()
                For Each box In Boxes
                    ' Setting Checked raises each box's CheckedChanged handlers, all inside this
                    ' one UI call.
                    box.Checked = Value
                Next
            End Sub)
    End Sub

    'Condition is checked on the UI thread.
    Public Function WaitFor(Condition As Func(Of Boolean), Optional Seconds As Double = 10) As Boolean
        ' Each poll is a blocking Invoke, so a busy UI thread delays the next check.
        Return Eventually(Function() Run(Condition), Seconds)
    End Function

    Public Shared Function Eventually(Condition As Func(Of Boolean), Seconds As Double) As Boolean
        Dim limit = Date.Now.AddSeconds(Seconds)
        Do
            ' Condition is checked at least once, even when Seconds is 0, and then every 100 ms,
            ' so Seconds 5 gives about 50 checks.
            If Condition() Then Return True
            Thread.Sleep(100)
        Loop While Date.Now < limit
        Return False
    End Function

    Public Function Logged(Text As String, Optional Seconds As Double = 5, Optional Since As Integer = 0) As Boolean
        ' Every ListBox1 item must be a String for the cast to work; Since skips earlier lines
        ' just as in DeviceSaid.
        Return WaitFor(Function() Main.ListBox1.Items.Cast(Of String).Skip(Since).Any(Function(l) l.Contains(Text)), Seconds)
    End Function

    Public Sub CallHandler(Name As String, ParamArray Arguments() As Object)
        ' Name must be a non-public instance method of FrmMain; Arguments are passed as they are,
        ' for example Nothing, Nothing for sender and event args.
        Dim method = GetType(FrmMain).GetMethod(Name, Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic)
        Run(Sub() method.Invoke(Main, Arguments))
    End Sub

    'The colour in the middle of an LED image.
    Public Shared Function LedColor(Image As Image) As Color
        ' The image must be a Bitmap; integer division picks the middle pixel, for example (8, 8)
        ' in a 16 by 16 image.
        Return CType(Image, Bitmap).GetPixel(Image.Width \ 2, Image.Height \ 2)
    End Function

    Public Shared ReadOnly Green As Color = Color.FromArgb(0, 200, 0)
    Public Shared ReadOnly Red As Color = Color.FromArgb(220, 0, 0)

    Public Sub Dispose() Implements IDisposable.Dispose
        Run(Sub() Main.ExitRFIDTerminal.PerformClick()) 'the window disposes its tray icon, else the process never ends
        ' Kill is only called if the stub has not exited yet, so an earlier StopDevices does not
        ' make it fail.
        If Not Devices.HasExited Then StopDevices()
    End Sub
End Class

''' <summary>
''' xUnit builds one AppFixture for all test classes marked Collection("App") before their first
''' test and disposes it after the last, so those tests share one window and one device stub.
''' </summary>
<CollectionDefinition("App")>
Public Class AppCollection
    Implements ICollectionFixture(Of AppFixture)
End Class

'Base of the test classes: App is the fixture, m its window.
Public MustInherit Class AppTestBase
    ''' <summary>
    ''' These are set when each test class is built, by which time the collection fixture has
    ''' already set Current.
    ''' </summary>
    Protected ReadOnly App As AppFixture = AppFixture.Current
    Protected ReadOnly m As FrmMain = App.Main
End Class

'Plays the console server: Text holds what the terminal sent.
Public Class ConsoleListener
    Implements IDisposable

    ''' <summary>
    ''' Listens on loopback only, at the port the AppFixture constructor writes into the window's
    ''' port box.
    ''' </summary>
    Private ReadOnly Listener As New TcpListener(IPAddress.Loopback, AppFixture.ConsolePort)
    Public Client As TcpClient 'the latest connection
    Public Text As String = ""
    Public Connections, Closed As Integer 'links accepted, links ended

    Public Sub New()
        Listener.Start()
        Listener.BeginAcceptTcpClient(AddressOf Accept, Nothing)
    End Sub

    Private Sub Accept(ar As IAsyncResult)
        Dim link As TcpClient
        Try
            link = Listener.EndAcceptTcpClient(ar)
            ' The next accept starts before this link is read, so a new connection is taken while
            ' the old one is still open.
            Listener.BeginAcceptTcpClient(AddressOf Accept, Nothing)
        Catch ex As ObjectDisposedException
            ' This is raised once Dispose has stopped the listener, and the pending accept ends
            ' here.
            Exit Sub
        End Try
        Client = link
        Interlocked.Increment(Connections)
        Dim buffer(1023) As Byte
        Try
            Do
                Dim n = link.GetStream.Read(buffer, 0, buffer.Length)
                ' Read returns 0 when the terminal closes its side.
                If n = 0 Then Exit Do
                SyncLock Listener
                    Text &= System.Text.Encoding.UTF8.GetString(buffer, 0, n)
                End SyncLock
            Loop
        Catch ex As Exception 'the link was closed
        End Try
        link.Close()
        ' Counted for every link, whether it ended with a normal close or with an error.
        Interlocked.Increment(Closed)
    End Sub

    Public Function Got(Message As String) As Boolean
        Return AppFixture.Eventually(Function() Text.Contains(Message), 5)
    End Function

    Public Sub Send(Message As String, Optional Ending As String = "|")
        ' Ending is appended to each message, so Send("OK") writes "OK|"; it goes only to the
        ' latest link.
        Dim bytes = System.Text.Encoding.UTF8.GetBytes(Message & Ending)
        Client.GetStream.Write(bytes, 0, bytes.Length)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Listener.Stop()
        Client?.Close()
    End Sub
End Class
