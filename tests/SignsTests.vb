'Issue 6: the LED signs table and the prices the console sends to the signs.
<Collection("App")>
Public Class SignsTests
    Private ReadOnly App As AppFixture

    Public Sub New(App As AppFixture)
        Me.App = App
    End Sub

    Private Shared Function Rows(f As FrmMain) As String()
        Return f.DataGridDisplays.Rows.Cast(Of DataGridViewRow).Where(Function(r) Not r.IsNewRow).Select(
            Function(r) String.Join(";", r.Cells.Cast(Of DataGridViewCell).Select(Function(c) c.Value & If(c.Style.BackColor.IsEmpty, "", " " & c.Style.BackColor.Name)))).ToArray
    End Function

    <Fact>
    Public Sub SavedRowsAreBackInTheNextRunAndClearStoresTheTableEmpty()
        Dim m = App.Main
        App.Run(Sub()
                    m.DataGridDisplays.Rows.Add(True, "21", "1")
                    m.DataGridDisplays.Rows.Add(False, "35", "15")
                End Sub)
        App.Click(m.BtnSaveDisplays)
        Dim w = AppFixture.StartWindow()
        Dim restored = CType(w.Invoke(Function() Rows(w)), String())
        Assert.True(App.EndRun(w))
        App.Click(m.ButClearTableSigns)
        Assert.Equal({"True;21;1;", "False;35;15;"}, restored)
        Assert.Empty(App.Run(Function() Rows(m)))
        Assert.Equal("0", GetSetting("RFID_Terminal", "Displays", "Count"))
    End Sub

    <Fact>
    Public Sub ConsolePricesGoToEnabledSignsGreenWhenTheSignAnswersRedWhenNot()
        Dim m = App.Main
        Dim before = App.Run(Function()
                                 m.DataGridDisplays.Rows.Add(True, "21", "1")
                                 m.DataGridDisplays.Rows.Add(True, "23", "2")
                                 m.DataGridDisplays.Rows.Add(False, "22", "1")
                                 Dim shown = {m.txtIP.Text, m.TxtPort.Text}
                                 m.txtIP.Text = "127.0.0.1"
                                 m.TxtPort.Text = CStr(AppFixture.ConsolePort)
                                 Return shown
                             End Function)
        Dim shownRows As String()
        Using server As New ConsoleListener
            App.Click(m.btnconnect)
            Assert.True(server.Got("<connect>") AndAlso App.WaitFor(Function() Not m.btnconnect.Enabled), "not connected")
            server.Send("<prices><tank1>1.437</tank1><tank2>1.389</tank2></prices>")
            App.WaitFor(Function() m.DataGridDisplays.Rows(1).Cells(3).Style.BackColor = Color.Red)
            shownRows = App.Run(Function() Rows(m))
            App.Click(m.btndisconnect)
        End Using
        App.Run(Sub()
                    m.DataGridDisplays.Rows.Clear()
                    m.txtIP.Text = before(0)
                    m.TxtPort.Text = before(1)
                End Sub)
        Assert.Equal({"True;21;1;1437 LightGreen", "True;23;2;1389 Red", "False;22;1;"}, shownRows)
        Assert.True(App.DeviceSaid("sign 21 price 1437"))
        Assert.False(App.DeviceSaid("sign 22 price 1437", 1))
    End Sub
End Class
