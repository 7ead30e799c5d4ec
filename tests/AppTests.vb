'The window, the log, the tray and the settings of the last run.
<Collection("App")>
Public Class AppTests
    Inherits AppTestBase

    <Fact>
    Public Sub StartsWithEightTabsAndStatusStrip()
        ' The pages are read on the UI thread, and Equal compares them in order, so a moved tab
        ' fails the test.
        Dim tabs = App.Run(Function() m.MainTab.TabPages.Cast(Of TabPage).ToArray)
        Assert.Equal({m.TabTrafic, m.TCP_Cliend, m.ReaderSet, m.MySQL, m.Fuelomat, m.Terminal, m.LedSigns, m.Attendance}, tabs)
        Assert.True(App.Run(Function() m.Visible AndAlso m.StatusStrip1.Visible))
    End Sub

    <Fact>
    Public Sub LoggedMessageIsListedAndInMonthLogFileAndClearListEmptiesList()
        Dim marker = "[Test]  " & Guid.NewGuid.ToString
        ' Substring(8) drops the eight-character "[Test]  " prefix, so the test expects
        ' WriteLongMessage to add that prefix itself.
        App.Run(Sub() m.WriteLongMessage("Test", marker.Substring(8)))
        Assert.True(App.Logged(marker))
        ' The log file is named by month and two-digit year and sits under LogFolder.
        Assert.Contains(marker, File.ReadAllText(m.LogFolder & "Terminal_Log_" & Format(Now, "MM_yy") & ".txt"))
        Assert.Equal(0, App.Run(Function()
                                    ' The items are saved and put back around ButClearList, so the
                                    ' shared window keeps its log; the count taken in between must
                                    ' be 0.
                                    Dim items = m.ListBox1.Items.Cast(Of Object).ToArray
                                    App.Click(m.ButClearList)
                                    Dim count = m.ListBox1.Items.Count
                                    m.ListBox1.Items.AddRange(items)
                                    Return count
                                End Function))
    End Sub

    <Fact>
    Public Sub ClosingHidesToTrayOpenAndDoubleClickShowItAgainExitEndsTheProgramAndItsTrayIcon()
        App.Run(Sub() m.Close())
        ' Close hides the window rather than disposing it.
        Assert.True(App.Run(Function() Not m.Visible AndAlso Not m.IsDisposed))
        App.Run(Sub() m.OpenRFIDForm.PerformClick())
        Assert.True(App.Run(Function() m.Visible))
        App.Run(Sub() m.Close())
        App.CallHandler("NotifyIcon1_MouseDoubleClick", Nothing, Nothing)
        Assert.True(App.Run(Function() m.Visible))
        ' A second window on its own thread, so exiting it leaves the fixture's window running.
        Dim w = AppFixture.StartWindow()
        Dim ended As New ManualResetEventSlim
        Dim trayGone = False
        w.Invoke(Sub()
                     ' ended is set by ThreadExit and trayGone by the disposal of NotifyIcon1;
                     ' both are checked after EndRun.
                     AddHandler Application.ThreadExit, Sub() ended.Set()
                     AddHandler w.NotifyIcon1.Disposed, Sub() trayGone = True
                 End Sub)
        Assert.True(App.EndRun(w))
        Assert.True(ended.Wait(5000) AndAlso w.IsDisposed AndAlso trayGone)
    End Sub

    <Fact>
    Public Sub LinkAboutAndButtonOpenTerminalShowTheirForms()
        App.CallHandler("LinkAbout_LinkClicked", Nothing, Nothing)
        App.Click(m.ButtonOpenTerminal)
        ' Both forms are read, then closed or hidden, in one UI call, so the default instances are
        ' those of the UI thread that showed them.
        Dim shown = App.Run(Function()
                                Dim forms = RFID_terminal.My.MyProject.Forms, box = forms.AboutBox, term = forms.TerminalForm
                                Dim texts = {CStr(box.Visible), box.LabelProductName.Text, box.LabelVersion.Text, CStr(term.Visible)}
                                box.Close()
                                term.Hide()
                                Return texts
                            End Function)
        Assert.Equal({"True", "RFID terminal", "Version " & GetType(FrmMain).Assembly.GetName.Version.ToString, "True"}, shown)
    End Sub

    <Fact>
    Public Sub SettingsAreBackInTheNextRun()
        ' Single throws unless exactly one checkbox in GroupReaders is labelled "14".
        Dim Reader14 = Function(f As FrmMain) f.GroupReaders.Controls.OfType(Of CheckBox).Single(Function(c) c.Text = "14")
        Dim Read = Function(f As FrmMain) {f.txtIP.Text, CStr(Reader14(f).Checked), CStr(f.RadioV3.Checked)}
        Dim Change = Sub(ip As String, tick As Boolean)
                         m.txtIP.Text = ip
                         Reader14(m).Checked = tick
                         ' Ticking reader 14 goes with V3 and unticking with V2, so one call sets
                         ' or restores all three values.
                         If tick Then m.RadioV3.Checked = True Else m.RadioV2.Checked = True
                     End Sub
        Dim before = App.Run(Function() m.txtIP.Text)
        App.Run(Sub() Change("127.0.0.9", True))
        Dim w = AppFixture.StartWindow()
        Dim after = CType(w.Invoke(Function() Read(w)), String())
        Assert.True(App.EndRun(w))
        ' The old IP, an unticked reader 14 and V2 are restored before the assert, so they are put
        ' back even if the assert fails.
        App.Run(Sub() Change(before, False))
        Assert.Equal({"127.0.0.9", "True", "True"}, after)
    End Sub
End Class
