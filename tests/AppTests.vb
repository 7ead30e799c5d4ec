'Issue 2: the program starts with its window, logs, the tray and the settings of the last run.
<Collection("App")>
Public Class AppTests
    Private ReadOnly App As AppFixture

    Public Sub New(App As AppFixture)
        Me.App = App
    End Sub

    <Fact>
    Public Sub StartsWithEightTabsAndStatusStrip()
        Dim m = App.Main
        Dim tabs = App.Run(Function() m.MainTab.TabPages.Cast(Of TabPage).ToArray)
        Assert.Equal({m.TabTrafic, m.TCP_Cliend, m.ReaderSet, m.MySQL, m.Fuelomat, m.Terminal, m.LedSigns, m.Attendance}, tabs)
        Assert.True(App.Run(Function() App.Main.Visible AndAlso App.Main.StatusStrip1.Visible))
        Assert.True(App.Logged("Program started."))
    End Sub
End Class
