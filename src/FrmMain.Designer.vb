Partial Class FrmMain
    Inherits System.Windows.Forms.Form

    Friend WithEvents StatusStrip1 As System.Windows.Forms.StatusStrip
    Friend WithEvents ToolStripStatusLabel1 As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents MainTab As System.Windows.Forms.TabControl
    Friend WithEvents TabTrafic As System.Windows.Forms.TabPage
    Friend WithEvents ListBox1 As System.Windows.Forms.ListBox
    Friend WithEvents TCP_Cliend As System.Windows.Forms.TabPage
    Friend WithEvents GroupServerSettings As System.Windows.Forms.GroupBox
    Friend WithEvents CheckTCPCliect As System.Windows.Forms.CheckBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents TxtPort As System.Windows.Forms.TextBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents txtIP As System.Windows.Forms.TextBox
    Friend WithEvents LblHost As System.Windows.Forms.Label
    Friend WithEvents btnconnect As System.Windows.Forms.Button
    Friend WithEvents btnsend As System.Windows.Forms.Button
    Friend WithEvents btndisconnect As System.Windows.Forms.Button
    Friend WithEvents ToolStripStatusLabel2 As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents ReaderSet As System.Windows.Forms.TabPage
    Friend WithEvents GroupBox_Reader_Settings As System.Windows.Forms.GroupBox
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents Button_Set_Reader As System.Windows.Forms.Button
    Friend WithEvents TextNewTimeout As System.Windows.Forms.TextBox
    Friend WithEvents TextNewAddr As System.Windows.Forms.TextBox
    Friend WithEvents TextBox_Addr As System.Windows.Forms.TextBox
    Friend WithEvents GroupReaders As System.Windows.Forms.GroupBox
    Friend WithEvents CheckScanEnable As System.Windows.Forms.CheckBox
    Friend WithEvents BackgroundWorker1 As System.ComponentModel.BackgroundWorker
    Friend WithEvents Timer1 As System.Windows.Forms.Timer
    Friend WithEvents Button_Test As System.Windows.Forms.Button
    Friend WithEvents BackgroundWorker2 As System.ComponentModel.BackgroundWorker
    Friend WithEvents CheckPassword As System.Windows.Forms.CheckBox
    Friend WithEvents TextPassword As System.Windows.Forms.TextBox
    Friend WithEvents TimerOnline As System.Windows.Forms.Timer
    Friend WithEvents ButClearList As System.Windows.Forms.Button
    Friend WithEvents LinkLabel1 As System.Windows.Forms.LinkLabel
    Friend WithEvents TimerFTDI As System.Windows.Forms.Timer
    Friend WithEvents BackgroundWorkerFTDI As System.ComponentModel.BackgroundWorker
    Friend WithEvents ToolTip1 As System.Windows.Forms.ToolTip
    Friend WithEvents ServerSamePC As System.Windows.Forms.CheckBox
    Friend WithEvents ExitRFIDTerminal As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents OpenRFIDForm As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents RadioV3 As System.Windows.Forms.RadioButton
    Friend WithEvents RadioV2 As System.Windows.Forms.RadioButton
    Friend WithEvents ToolStripConsole As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents ToolStripUSB As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents GroupBoxV3 As System.Windows.Forms.GroupBox
    Friend WithEvents ContextMenuStrip1 As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents ContextMenuStrip2 As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents ExitToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ButtonReset As System.Windows.Forms.Button
    Friend WithEvents CheckMultiReader As System.Windows.Forms.CheckBox

End Class
