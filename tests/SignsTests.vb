'The LED signs table and the console's prices on the signs.
<Collection("App")>
Public Class SignsTests
    Inherits AppTestBase

    ''' <summary>
    ''' Each non-new row becomes its cell values joined by ";". A cell's back colour name follows
    ''' its value after a space, but only when a colour is set. So "True;21;1;1437 LightGreen"
    ''' records both the value shown and how the sign answered.
    ''' </summary>
    Private Shared Function Rows(f As FrmMain) As String()
        Return f.DataGridDisplays.Rows.Cast(Of DataGridViewRow).Where(Function(r) Not r.IsNewRow).Select(
            Function(r) String.Join(";", r.Cells.Cast(Of DataGridViewCell).Select(Function(c) c.Value & If(c.Style.BackColor.IsEmpty, "", " " & c.Style.BackColor.Name)))).ToArray
    End Function

    <Fact>
    Public Sub SavedRowsAreBackInTheNextRunAndClearStoresTheTableEmpty()
        App.Run(Sub()
                    m.DataGridDisplays.Rows.Add(True, "21", "1")
                    m.DataGridDisplays.Rows.Add(False, "35", "15")
                End Sub)
        App.Click(m.BtnSaveDisplays)
        ' A second window is started after the save so the restored rows come from stored
        ' settings, not from the grid still in memory.
        Dim w = AppFixture.StartWindow()
        Dim restored = CType(w.Invoke(Function() Rows(w)), String())
        Assert.True(App.EndRun(w))
        ' Clearing runs only after the second window has ended, so the empty table it stores is
        ' checked on its own.
        App.Click(m.ButClearTableSigns)
        Assert.Equal({"True;21;1;", "False;35;15;"}, restored)
        Assert.Empty(App.Run(Function() Rows(m)))
        Assert.Equal("0", GetSetting("RFID_Terminal", "Displays", "Count"))
    End Sub

    <Fact>
    Public Sub ConsolePricesGoToEnabledSignsGreenWhenTheSignAnswersRedWhenNot()
        App.Run(Sub()
                    m.DataGridDisplays.Rows.Add(True, "21", "1")
                    m.DataGridDisplays.Rows.Add(True, "23", "2")
                    m.DataGridDisplays.Rows.Add(False, "22", "1")
                End Sub)
        ' The third column picks the tank, so sign 21 (tank 1) shows 1.437 as 1437 and sign 23
        ' (tank 2) shows 1389. The disabled row 22 gets no value.
        App.CallHandler("ServerMessage", "<prices><tank1>1.437</tank1><tank2>1.389</tank2></prices>") 'as the console link passes it on
        Dim shownRows = App.Run(Function() Rows(m))
        ' The grid is cleared before the asserts, so a failing assert still leaves no rows for
        ' later tests in the shared collection.
        App.Run(Sub() m.DataGridDisplays.Rows.Clear())
        Assert.Equal({"True;21;1;1437 LightGreen", "True;23;2;1389 Red", "False;22;1;"}, shownRows)
        Assert.True(App.DeviceSaid("sign 21 price 1437"))
        Assert.False(App.DeviceSaid("sign 22 price 1437", 1))
    End Sub
End Class
