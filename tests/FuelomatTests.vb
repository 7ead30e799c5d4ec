'Fuelomat records over the serial port (a stand-in linked at Port) to the console; its settings.
<Collection("App")>
Public Class FuelomatTests
    Private ReadOnly App As AppFixture
    ''' <summary>
    ''' The path where socat links its pty; both the stub and the window open the port by this name.
    ''' </summary>
    Private Const Port As String = "/dev/ttyUSB7"

    Public Sub New(App As AppFixture)
        Me.App = App
    End Sub

    Private Shared Sub Term(p As Process) 'SIGTERM: socat removes its link
        ' Waits for the kill command and then for the process, so the link is gone before the next
        ' step.
        Process.Start("kill", CStr(p.Id)).WaitForExit()
        p.WaitForExit()
    End Sub

    Private Shared Function Listed(w As FrmMain, Text As String, Optional Seconds As Double = 10) As Boolean
        ' Reads the list on w's UI thread and polls for up to Seconds.
        Return AppFixture.Eventually(Function() CBool(w.Invoke(Function() w.ListBoxFuelomat.Items.Cast(Of String).Any(Function(l) l.Contains(Text)))), Seconds)
    End Function

    'Ticks CheckFuelomat with the port that w's Load listed, runs Check, unticks (LED red: the port is closed).
    Private Shared Sub Ticked(w As FrmMain, Led As Color, Check As Action)
        w.Invoke(Sub()
                     w.MainTab.SelectedTab = w.Fuelomat
                     w.ComboComFuelomat.SelectedItem = Port
                     w.CheckFuelomat.Checked = True
                 End Sub)
        Try
            ' The LED is read right after ticking, with no wait, so it must already show whether
            ' the port opened.
            Assert.Equal(Led, AppFixture.LedColor(w.Invoke(Function() w.FuelomatLED.Image)))
            Check?.Invoke()
        Finally
            ' Unticks even on failure, and the assertion after it expects red, which means the
            ' port is closed.
            w.Invoke(Sub() w.CheckFuelomat.Checked = False)
        End Try
        Assert.Equal(AppFixture.Red, AppFixture.LedColor(w.Invoke(Function() w.FuelomatLED.Image)))
    End Sub

    <Fact>
    Public Sub RecordsGoToTheConsoleAndAreErased()
        ' The stub links Port and holds two records, 1234 for reader 3 and ABC77 for reader 12.
        Dim device = AppFixture.StartStub("fuelomat.py", "--link " & Port & " 1234:3 ABC77:12", New List(Of String))
        Dim w = AppFixture.StartWindow()
        Try
            Using console As New ConsoleListener
                w.Invoke(Sub()
                             w.MainTab.SelectedTab = w.TCP_Cliend
                             w.txtIP.Text = "127.0.0.1"
                             w.TxtPort.Text = CStr(AppFixture.ConsolePort)
                             w.btnconnect.PerformClick()
                         End Sub)
                Assert.True(console.Got("<connect>"))
                Ticked(w, AppFixture.Green, Sub()
                                                Assert.True(Listed(w, "System Replay ERASED!"))
                                                ' Each record reaches the console as a key with FMT
                                                ' in front, in the stub's order.
                                                Assert.True(console.Got("<key><reader>3</reader><value>FMT1234</value></key>|<key><reader>12</reader><value>FMTABC77</value></key>|"))
                                                Assert.True(Listed(w, "No records found"))
                                                ' Picking a port that does not exist turns the LED
                                                ' red, and picking Port again turns it green, so a
                                                ' change of selection reopens the port.
                                                w.Invoke(Sub() w.ComboComFuelomat.SelectedIndex = w.ComboComFuelomat.Items.Add("/dev/ttyUSB9"))
                                                Assert.Equal(AppFixture.Red, AppFixture.LedColor(w.Invoke(Function() w.FuelomatLED.Image)))
                                                w.Invoke(Sub() w.ComboComFuelomat.SelectedItem = Port)
                                                Assert.Equal(AppFixture.Green, AppFixture.LedColor(w.Invoke(Function() w.FuelomatLED.Image)))
                                            End Sub)
            End Using
        Finally
            Assert.True(App.EndRun(w))
            ' The window ends first, then socat goes, so the port is closed before its link
            ' disappears.
            Term(device)
        End Try
    End Sub

    <Fact>
    Public Sub PortGoneIsRedAndSilentDeviceTimesOut() 'in 30 s
        ' A pair of ptys with one end linked at Port and nothing behind the other, so the device
        ' never answers.
        Dim link = Function() Process.Start(New ProcessStartInfo("socat", "pty,raw,echo=0,link=" & Port & " pty,raw,echo=0") With {.UseShellExecute = False})
        Dim silent = link()
        ' Gives socat half a second to create the link.
        Thread.Sleep(500)
        Dim w = AppFixture.StartWindow()
        Try
            ' Removing the link before ticking leaves no port to open, so the LED must be red.
            Term(silent)
            Ticked(w, AppFixture.Red, Nothing)
            silent = link()
            Thread.Sleep(500)
            ' The test waits up to 40 seconds for the timeout message; the test takes about 30
            ' seconds.
            Ticked(w, AppFixture.Green, Sub() Assert.True(Listed(w, "Time Out Communication...", 40)))
        Finally
            Assert.True(App.EndRun(w))
            ' The second socat may already have ended.
            If Not silent.HasExited Then Term(silent)
        End Try
    End Sub

    <Fact>
    Public Sub IdAndPasswordAreKeptAndTestIdIsANumber()
        Dim m = App.Main
        Dim Type = Sub(id As String, pass As String) App.Run(Sub()
                                                                 m.FuelomatID.Text = id
                                                                 m.FuelomatPass.Text = pass
                                                             End Sub)
        Type("77", "s3cret")
        Dim w = AppFixture.StartWindow()
        ' A new window loads the ID and password typed in the main window, so both are kept
        ' between windows.
        Dim kept = w.Invoke(Function() w.FuelomatID.Text & "/" & w.FuelomatPass.Text)
        Assert.True(App.EndRun(w))
        Type("", "")
        Assert.Equal("77/s3cret", kept)
        ' Both non-numeric and empty input turn back into "1".
        For Each typed In {"abc", ""}
            Assert.Equal("1", App.Run(Function()
                                          m.TextIDTest.Text = typed
                                          Return m.TextIDTest.Text
                                      End Function))
        Next
    End Sub
End Class
