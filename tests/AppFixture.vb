Imports System.Net
Imports System.Net.Sockets
Imports System.Reflection

'Starts the program's main window on a UI thread of its own, as the program starts it (FrmMain's default
'instance), with stubs/devices.py playing the reader bus and the desk reader. All tests share it.
Public Class AppFixture
    Implements IDisposable

    Public Shared ReadOnly Repo As String = Environment.GetEnvironmentVariable("RFID_REPO")
    Public Shared ReadOnly PortBase As Integer = CInt(If(Environment.GetEnvironmentVariable("RFID_PORT_BASE"), "7100"))
    Public Shared ReadOnly BusPort As Integer = PortBase + 1
    Public Shared ReadOnly DeskPort As Integer = PortBase + 2
    Public Shared ReadOnly ConsolePort As Integer = PortBase + 10

    Public Main As FrmMain
    Public Devices As Process
    Public ReadOnly DeviceLines As New List(Of String)

    Public Sub New()
        StartDevices()
        Main = StartWindow()
        Assert.True(WaitFor(Function() lngHandle_terminal <> Nothing, 15), "the terminal bus converter was not opened")
    End Sub

    'A window of a new run of the program on a new UI thread; its Load runs before this returns.
    Public Shared Function StartWindow() As FrmMain
        Dim window As FrmMain = Nothing
        Dim ready As New ManualResetEventSlim
        Dim ui As New Thread(Sub()
                                 window = RFID_terminal.My.MyProject.Forms.FrmMain
                                 AddHandler window.Shown, Sub() ready.Set()
                                 Application.Run(window)
                             End Sub)
        ui.SetApartmentState(ApartmentState.STA)
        ui.IsBackground = True
        ui.Start()
        Assert.True(ready.Wait(30000), "the main window did not start")
        Return window
    End Function

    'Ends a window of StartWindow as Exit does; waits until the tests' window has its bus converter again.
    Public Function EndRun(Window As FrmMain) As Boolean
        Window.Invoke(Sub()
                          Window.NotifyIcon1.Dispose() 'Mono leaves it out of the form's components
                          Window.ExitRFIDTerminal.PerformClick()
                      End Sub)
        Return WaitFor(Function() FT_GetQueueStatus(lngHandle_terminal, 0) = 0, 15)
    End Function

    Public Sub StartDevices(Optional Arguments As String = "--readers 1,2 --signs 21,22")
        Devices = StartStub("devices.py", "--bus-port " & BusPort & " --desk-port " & DeskPort & " " & Arguments, DeviceLines)
    End Sub

    Public Sub StopDevices()
        Devices.Kill()
        Devices.WaitForExit()
    End Sub

    'Types a line on the devices' standard input, e.g. "card 1 0012345678".
    Public Sub DeviceSay(Line As String)
        Devices.StandardInput.WriteLine(Line)
        Devices.StandardInput.Flush()
    End Sub

    Public Function DeviceSaid(Text As String, Optional Seconds As Integer = 5) As Boolean
        Return Eventually(Function()
                              SyncLock DeviceLines
                                  Return DeviceLines.Any(Function(l) l.Contains(Text))
                              End SyncLock
                          End Function, Seconds)
    End Function

    Public Shared Function StartStub(Script As String, Arguments As String, Lines As List(Of String)) As Process
        Dim info As New ProcessStartInfo("python3", "-u " & Path.Combine(Repo, "stubs", Script) & " " & Arguments) With {
            .UseShellExecute = False, .RedirectStandardInput = True, .RedirectStandardOutput = True}
        Dim stub = Process.Start(info)
        AddHandler stub.OutputDataReceived, Sub(s, e)
                                                If e.Data Is Nothing Then Exit Sub
                                                SyncLock Lines
                                                    Lines.Add(e.Data)
                                                End SyncLock
                                            End Sub
        stub.BeginOutputReadLine()
        Thread.Sleep(700)
        Return stub
    End Function

    'Runs on the window's UI thread.
    Public Function Run(Of T)(Work As Func(Of T)) As T
        Return CType(Main.Invoke(Work), T)
    End Function

    Public Sub Run(Work As Action)
        Main.Invoke(Work)
    End Sub

    'Clicks Button on its tab page, as PerformClick needs it shown; the page shown before comes back.
    Public Sub Click(Button As Button)
        Run(Sub()
                Dim shown = Main.MainTab.SelectedTab, page = Button.Parent
                Do Until TypeOf page Is TabPage
                    page = page.Parent
                Loop
                Main.MainTab.SelectedTab = CType(page, TabPage)
                Button.PerformClick()
                Main.MainTab.SelectedTab = shown
            End Sub)
    End Sub

    'Waits until Condition, checked on the UI thread, holds.
    Public Function WaitFor(Condition As Func(Of Boolean), Optional Seconds As Double = 10) As Boolean
        Return Eventually(Function() Run(Condition), Seconds)
    End Function

    Public Shared Function Eventually(Condition As Func(Of Boolean), Seconds As Double) As Boolean
        Dim limit = Date.Now.AddSeconds(Seconds)
        Do
            If Condition() Then Return True
            Thread.Sleep(100)
        Loop While Date.Now < limit
        Return False
    End Function

    Public Function Logged(Text As String, Optional Seconds As Double = 5) As Boolean
        Return WaitFor(Function() Main.ListBox1.Items.Cast(Of String).Any(Function(l) l.Contains(Text)), Seconds)
    End Function

    'Calls a Private handler of the window, e.g. a LinkClicked handler, on the UI thread.
    Public Sub CallHandler(Name As String, ParamArray Arguments() As Object)
        Dim method = GetType(FrmMain).GetMethod(Name, BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public)
        Run(Sub() method.Invoke(Main, Arguments))
    End Sub

    'The colour in the middle of an LED image (the resources are plain colours).
    Public Shared Function LedColor(Image As Image) As Color
        Return CType(Image, Bitmap).GetPixel(Image.Width \ 2, Image.Height \ 2)
    End Function

    Public Shared ReadOnly Green As Color = Color.FromArgb(0, 200, 0)
    Public Shared ReadOnly Red As Color = Color.FromArgb(220, 0, 0)

    Public Sub Dispose() Implements IDisposable.Dispose
        'Mono leaves a NotifyIcon out of the form's components; its finalizer would reach the closed display
        Run(Sub() Main.NotifyIcon1.Dispose())
        If Not Devices.HasExited Then StopDevices()
    End Sub
End Class

<CollectionDefinition("App")>
Public Class AppCollection
    Implements ICollectionFixture(Of AppFixture)
End Class

'Plays the console server on 127.0.0.1: keeps what the terminal sends and sends the terminal messages.
Public Class ConsoleListener
    Implements IDisposable

    Private ReadOnly Listener As New TcpListener(IPAddress.Loopback, AppFixture.ConsolePort)
    Public Client As TcpClient
    Private ReadOnly Clients As New List(Of TcpClient)
    Private ReadOnly Received As New System.Text.StringBuilder

    Public Sub New()
        Listener.Start()
        Listener.BeginAcceptTcpClient(AddressOf Accept, Nothing)
    End Sub

    'Accepts each connection of the terminal (Connections counts them); Client is the latest.
    Private Sub Accept(ar As IAsyncResult)
        Dim link As TcpClient
        Try
            link = Listener.EndAcceptTcpClient(ar)
            Listener.BeginAcceptTcpClient(AddressOf Accept, Nothing)
        Catch ex As ObjectDisposedException
            Exit Sub
        End Try
        SyncLock Clients
            Clients.Add(link)
            Client = link
        End SyncLock
        Dim buffer(1023) As Byte
        Dim stream = link.GetStream
        Try
            Do
                Dim n = stream.Read(buffer, 0, buffer.Length)
                If n = 0 Then Exit Do
                SyncLock Received
                    Received.Append(System.Text.Encoding.UTF8.GetString(buffer, 0, n))
                End SyncLock
            Loop
        Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is ObjectDisposedException
        End Try
        Interlocked.Increment(Closed)
    End Sub

    Public Closed As Integer 'connections that have ended

    Public ReadOnly Property Connections As Integer
        Get
            SyncLock Clients
                Return Clients.Count
            End SyncLock
        End Get
    End Property

    Public ReadOnly Property Text As String
        Get
            SyncLock Received
                Return Received.ToString
            End SyncLock
        End Get
    End Property

    Public Function Got(Message As String, Optional Seconds As Double = 5) As Boolean
        Return AppFixture.Eventually(Function() Text.Contains(Message), Seconds)
    End Function

    Public Sub Send(Message As String)
        Dim bytes = System.Text.Encoding.UTF8.GetBytes(Message & "|")
        Client.GetStream.Write(bytes, 0, bytes.Length)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Listener.Stop()
        SyncLock Clients
            Clients.ForEach(Sub(c) c.Close())
        End SyncLock
    End Sub
End Class
