'Staff attendance against the web application (its stand-in on PortBase + 20).
<Collection("App")>
Public Class AttendanceTests
    Implements IDisposable

    Private ReadOnly App As AppFixture
    Private ReadOnly Server As Process
    Private ReadOnly Said As New List(Of String)
    Private ReadOnly Employees As String = Path.GetTempFileName()

    Public Sub New(App As AppFixture)
        Me.App = App
        File.WriteAllText(Employees, "[{""em_code"":""E71"",""em_rfid"":""0000007101"",""first_name"":""Ann"",""last_name"":""Lee""}]")
        ' Starts the stub on PortBase + 20 with token t0ken and the one-employee file, so only
        ' t0ken is accepted and only card 0000007101 belongs to someone; the stub's output lines
        ' are collected in Said.
        Server = AppFixture.StartStub("attendance_server.py", "--port " & (AppFixture.PortBase + 20) & " --token t0ken --employees " & Employees, Said)
        ' Points the application at the stub and turns attendance on; the token box stays blank
        ' until Refresh fills it in.
        Settings("http://127.0.0.1:" & (AppFixture.PortBase + 20), True)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Sets the host back to blank and attendance off, so later classes in the "App" collection
        ' run without attendance.
        Settings("", False)
        ' The stub can already be dead here, because RefreshListsTheEmployeesOrTheCachedList kills
        ' it.
        If Not Server.HasExited Then Server.Kill()
    End Sub

    Private Sub Settings(Host As String, Attendance As Boolean)
        App.Run(Sub()
                    App.Main.AppHost.Text = Host
                    App.Main.TokenTextBox.Text = ""
                    App.Main.CheckAttendance.Checked = Attendance
                End Sub)
    End Sub

    'Clicks GetRefresh with Token; gives the employees listed and the LED's colour.
    Private Function Refresh(Token As String) As String
        App.Run(Sub()
                    ' The list is cleared first, so the result shows only what this click put in.
                    App.Main.ListEmployee.Items.Clear()
                    App.Main.TokenTextBox.Text = Token
                End Sub)
        App.Click(App.Main.GetRefresh)
        Return App.Run(Function()
                           Dim led = AppFixture.LedColor(App.Main.OnlineAttendance.Image)
                           ' Gives the items joined by commas, then " green", " red" or nothing;
                           ' for example, "Ann Lee E71 green", or " red" when the list is empty
                           ' and the LED is red.
                           Return String.Join(",", App.Main.ListEmployee.Items.Cast(Of String)) & If(led = AppFixture.Green, " green", If(led = AppFixture.Red, " red", ""))
                       End Function)
    End Function

    'Waits until reader 1's display shows Text after devices' line From; gives the next line.
    Private Function Shown(Text As String, From As Integer) As Integer
        Dim Find = Function()
                       SyncLock App.DeviceLines
                           ' The search starts at From, so a matching line from an earlier step is
                           ' never counted again.
                           Return App.DeviceLines.FindIndex(From, Function(l) l.Contains("reader 01 display 1 '" & Text & "'"))
                       End SyncLock
                   End Function
        Assert.True(AppFixture.Eventually(Function() Find() >= 0, 13), Text)
        App.WaitFor(Function() Not EmplMainMessage.Enable) 'its answer is in: Timer1_Tick's DoEvents would run a click
        ' The next search starts after this match, so two "Off Line" messages in a row each need a
        ' line of their own.
        Return Find() + 1
    End Function

    Private Function Stored(Instruction As String) As String
        ' Matches only the stub's "stored:" lines whose JSON carries this instruction.
        Dim Has = Function(l As String) l.StartsWith("stored:") AndAlso l.Contains("""instruction"": """ & Instruction & """")
        Assert.True(AppFixture.Eventually(Function() Said.Any(Has), 5), Instruction)
        ' Last picks the newest line when the same instruction was stored more than once.
        Return Said.Last(Has)
    End Function

    <Fact>
    Public Sub RefreshListsTheEmployeesOrTheCachedList()
        ' Taken before the first refresh, so Shown looks only at device lines from this test.
        Dim start = App.DeviceLines.Count
        Assert.Equal("Ann Lee E71 green", Refresh("t0ken"))
        ' A successful refresh writes the list to jsonlist.txt, and a failed refresh later falls
        ' back to it.
        Assert.Contains("""E71""", File.ReadAllText(App.Main.SettingsFolder & "jsonlist.txt"))
        start = Shown("On Line", start)
        'A refused token, then the application down: the cached list, red
        Assert.Equal("Ann Lee E71 red", Refresh("wrong"))
        start = Shown("Off Line", start)
        Server.Kill()
        ' With the stub killed, the cached list is still shown, but the LED is red.
        Assert.Equal("Ann Lee E71 red", Refresh("t0ken"))
        Shown("Off Line", start)
        File.Delete(App.Main.SettingsFolder & "jsonlist.txt") 'as on a first run
        ' With no cache and no server, the list is empty and only the LED colour is left.
        Assert.Equal(" red", Refresh("t0ken"))
    End Sub

    <Fact>
    Public Sub CardChecksInThenOut()
        Dim m = App.Main
        Refresh("t0ken")
        Dim Tick = Sub(v As Boolean) App.Run(Sub()
                                                 m.CheckScanEnable.Checked = v
                                                 m.CheckOfficeRFID.Checked = v
                                             End Sub)
        Tick(True)
        Try
            ' Waits until ticking CheckOfficeRFID has opened the desk reader's handle.
            Assert.True(App.WaitFor(Function() lngHandle_InReader <> Nothing, 10))
            Dim at = App.DeviceLines.Count
            App.DeviceSay("card 1 0000007101")
            at = Shown("Hello Ann", at)
            Dim greeted = Stopwatch.StartNew
            Assert.Contains("""E71""", File.ReadAllText(m.SettingsFolder & "live_workers.txt"))
            Assert.Contains("E71", Stored("live_working"))
            'Out at the desk reader; its greeting waits for the main message, back ten seconds after the first
            App.DeviceSay("desk 0000007101")
            ' Both times are hh:mm:ss followed by a space, in the one record for E71.
            Assert.Matches("""em_code"": ""E71"".*""in_time"": ""\d\d:\d\d:\d\d "", ""out_time"": ""\d\d:\d\d:\d\d """, Stored("add_attendance"))
            Assert.Equal("[]", File.ReadAllText(m.SettingsFolder & "live_workers.txt"))
            at = Shown("On Line", at)
            ' The "On Line" main message comes back about ten seconds after the greeting, and the
            ' upper bound of 13 leaves room for polling.
            Assert.InRange(greeted.Elapsed.TotalSeconds, 10, 13)
            Shown("Bye Ann", at)
            App.DeviceSay("desk 0000009999")
            Assert.True(App.Logged("No employee has card 0000009999"))
            File.WriteAllText(Employees, "[]") 'Ann is gone
            ' The refresh loads the now-empty list, so Ann's card no longer matches anyone.
            Refresh("t0ken")
            App.DeviceSay("desk 0000007101")
            Assert.True(App.Logged("No employee has card 0000007101"))
        Finally
            ' Runs even when an assertion fails, so later tests start with scanning and the desk
            ' reader off.
            Tick(False)
        End Try
    End Sub
End Class
