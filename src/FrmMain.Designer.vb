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

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.MainTab = New System.Windows.Forms.TabControl()
        Me.TabTrafic = New System.Windows.Forms.TabPage()
        Me.ListBox1 = New System.Windows.Forms.ListBox()
        Me.ButClearList = New System.Windows.Forms.Button()
        Me.Button3 = New System.Windows.Forms.Button()
        Me.ButtonDir = New System.Windows.Forms.Button()
        Me.CheckDataMonitor = New System.Windows.Forms.CheckBox()
        Me.LinkLabel1 = New System.Windows.Forms.LinkLabel()
        Me.LinkAbout = New System.Windows.Forms.LinkLabel()
        Me.Label28 = New System.Windows.Forms.Label()
        Me.LabelDataOut = New System.Windows.Forms.Label()
        Me.LabelDataIn = New System.Windows.Forms.Label()
        Me.TCP_Cliend = New System.Windows.Forms.TabPage()
        Me.GroupServerSettings = New System.Windows.Forms.GroupBox()
        Me.CheckTCPCliect = New System.Windows.Forms.CheckBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.txtIP = New System.Windows.Forms.TextBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.TxtPort = New System.Windows.Forms.TextBox()
        Me.LblHost = New System.Windows.Forms.Label()
        Me.CheckPassword = New System.Windows.Forms.CheckBox()
        Me.TextPassword = New System.Windows.Forms.TextBox()
        Me.ButtPassword = New System.Windows.Forms.Button()
        Me.ServerSamePC = New System.Windows.Forms.CheckBox()
        Me.CheckPointCheck = New System.Windows.Forms.CheckBox()
        Me.btnconnect = New System.Windows.Forms.Button()
        Me.btnsend = New System.Windows.Forms.Button()
        Me.btndisconnect = New System.Windows.Forms.Button()
        Me.ReaderSet = New System.Windows.Forms.TabPage()
        Me.GroupBox_Reader_Settings = New System.Windows.Forms.GroupBox()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.TextBox_Addr = New System.Windows.Forms.TextBox()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.TextNewAddr = New System.Windows.Forms.TextBox()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.TextNewTimeout = New System.Windows.Forms.TextBox()
        Me.Button_Set_Reader = New System.Windows.Forms.Button()
        Me.Button_Test = New System.Windows.Forms.Button()
        Me.CheckScanEnable = New System.Windows.Forms.CheckBox()
        Me.CheckMultiReader = New System.Windows.Forms.CheckBox()
        Me.RadioV2 = New System.Windows.Forms.RadioButton()
        Me.RadioV3 = New System.Windows.Forms.RadioButton()
        Me.ButtonReset = New System.Windows.Forms.Button()
        Me.GroupBoxV3 = New System.Windows.Forms.GroupBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.TextBoxOpenDisplay = New System.Windows.Forms.TextBox()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.TextBoxLockedDisplay = New System.Windows.Forms.TextBox()
        Me.Label8 = New System.Windows.Forms.Label()
        Me.TextBoxChoice = New System.Windows.Forms.TextBox()
        Me.GroupReaders = New System.Windows.Forms.GroupBox()
        Me.GroupInReader = New System.Windows.Forms.GroupBox()
        Me.CheckOfficeRFID = New System.Windows.Forms.CheckBox()
        Me.InReaderLED = New System.Windows.Forms.PictureBox()
        Me.Label14 = New System.Windows.Forms.Label()
        Me.LabelInRFID = New System.Windows.Forms.Label()
        Me.GroupTempReader = New System.Windows.Forms.GroupBox()
        Me.Label31 = New System.Windows.Forms.Label()
        Me.TextBoxTempAddr = New System.Windows.Forms.TextBox()
        Me.ButtReadTemp = New System.Windows.Forms.Button()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.Label17 = New System.Windows.Forms.Label()
        Me.ComboLEDOut = New System.Windows.Forms.ComboBox()
        Me.Label18 = New System.Windows.Forms.Label()
        Me.IndicatorGreen = New System.Windows.Forms.PictureBox()
        Me.Label19 = New System.Windows.Forms.Label()
        Me.OutLED1 = New System.Windows.Forms.PictureBox()
        Me.Label20 = New System.Windows.Forms.Label()
        Me.OutLED2 = New System.Windows.Forms.PictureBox()
        Me.Label21 = New System.Windows.Forms.Label()
        Me.OutLED3 = New System.Windows.Forms.PictureBox()
        Me.Label22 = New System.Windows.Forms.Label()
        Me.OutLED4 = New System.Windows.Forms.PictureBox()
        Me.Label23 = New System.Windows.Forms.Label()
        Me.OutLED5 = New System.Windows.Forms.PictureBox()
        Me.Label24 = New System.Windows.Forms.Label()
        Me.OutLED6 = New System.Windows.Forms.PictureBox()
        Me.Label25 = New System.Windows.Forms.Label()
        Me.OutLED7 = New System.Windows.Forms.PictureBox()
        Me.Label26 = New System.Windows.Forms.Label()
        Me.OutLED8 = New System.Windows.Forms.PictureBox()
        Me.MySQL = New System.Windows.Forms.TabPage()
        Me.Label9 = New System.Windows.Forms.Label()
        Me.TextMySQLServer = New System.Windows.Forms.TextBox()
        Me.Label10 = New System.Windows.Forms.Label()
        Me.TextDatabase = New System.Windows.Forms.TextBox()
        Me.Label11 = New System.Windows.Forms.Label()
        Me.TextDbUser = New System.Windows.Forms.TextBox()
        Me.Label12 = New System.Windows.Forms.Label()
        Me.TextDbPassword = New System.Windows.Forms.TextBox()
        Me.Label13 = New System.Windows.Forms.Label()
        Me.LedMySQLServer = New System.Windows.Forms.PictureBox()
        Me.CheckMySQL = New System.Windows.Forms.CheckBox()
        Me.ButMySQLOpen = New System.Windows.Forms.Button()
        Me.ButtMySQLClose = New System.Windows.Forms.Button()
        Me.BtnXMLFolder = New System.Windows.Forms.Button()
        Me.LabelXMLPath = New System.Windows.Forms.Label()
        Me.Button1 = New System.Windows.Forms.Button()
        Me.Fuelomat = New System.Windows.Forms.TabPage()
        Me.GroupFuelomat = New System.Windows.Forms.GroupBox()
        Me.ComboComFuelomat = New System.Windows.Forms.ComboBox()
        Me.CheckFuelomat = New System.Windows.Forms.CheckBox()
        Me.FuelomatLED = New System.Windows.Forms.PictureBox()
        Me.Label15 = New System.Windows.Forms.Label()
        Me.FuelomatID = New System.Windows.Forms.TextBox()
        Me.Label16 = New System.Windows.Forms.Label()
        Me.FuelomatPass = New System.Windows.Forms.TextBox()
        Me.TextTest = New System.Windows.Forms.TextBox()
        Me.TextIDTest = New System.Windows.Forms.TextBox()
        Me.Button2 = New System.Windows.Forms.Button()
        Me.ListBoxFuelomat = New System.Windows.Forms.ListBox()
        Me.TextInputBuffer = New System.Windows.Forms.TextBox()
        Me.Terminal = New System.Windows.Forms.TabPage()
        Me.TerminalEnable = New System.Windows.Forms.CheckBox()
        Me.ButtonOpenTerminal = New System.Windows.Forms.Button()
        Me.LedSigns = New System.Windows.Forms.TabPage()
        Me.GroupBox2 = New System.Windows.Forms.GroupBox()
        Me.Label27 = New System.Windows.Forms.Label()
        Me.TextBoxAdd = New System.Windows.Forms.TextBox()
        Me.Label29 = New System.Windows.Forms.Label()
        Me.TextBoxNewAdd = New System.Windows.Forms.TextBox()
        Me.ButtonTestDisplay = New System.Windows.Forms.Button()
        Me.ButtonSetDisplay = New System.Windows.Forms.Button()
        Me.Label30 = New System.Windows.Forms.Label()
        Me.TextBoxTest = New System.Windows.Forms.TextBox()
        Me.GroupSigns = New System.Windows.Forms.GroupBox()
        Me.DataGridDisplays = New System.Windows.Forms.DataGridView()
        Me.BtnSaveDisplays = New System.Windows.Forms.Button()
        Me.ButClearTableSigns = New System.Windows.Forms.Button()
        Me.Enable = New System.Windows.Forms.DataGridViewCheckBoxColumn()
        Me.Address = New System.Windows.Forms.DataGridViewComboBoxColumn()
        Me.Tank = New System.Windows.Forms.DataGridViewComboBoxColumn()
        Me.Display = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.Attendance = New System.Windows.Forms.TabPage()
        Me.Label32 = New System.Windows.Forms.Label()
        Me.AppHost = New System.Windows.Forms.TextBox()
        Me.Label33 = New System.Windows.Forms.Label()
        Me.TokenTextBox = New System.Windows.Forms.TextBox()
        Me.Label34 = New System.Windows.Forms.Label()
        Me.OnlineAttendance = New System.Windows.Forms.PictureBox()
        Me.CheckAttendance = New System.Windows.Forms.CheckBox()
        Me.CheckGetRFID = New System.Windows.Forms.CheckBox()
        Me.GetRFIDTextBox = New System.Windows.Forms.TextBox()
        Me.GetRefresh = New System.Windows.Forms.Button()
        Me.TestButt = New System.Windows.Forms.Button()
        Me.ListEmployee = New System.Windows.Forms.ListBox()
        Me.StatusStrip1 = New System.Windows.Forms.StatusStrip()
        Me.ToolStripStatusLabel1 = New System.Windows.Forms.ToolStripStatusLabel()
        Me.ToolStripStatusLabel2 = New System.Windows.Forms.ToolStripStatusLabel()
        Me.ToolStripConsole = New System.Windows.Forms.ToolStripStatusLabel()
        Me.ToolStripUSB = New System.Windows.Forms.ToolStripStatusLabel()
        Me.ContextMenuStrip1 = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.OpenRFIDForm = New System.Windows.Forms.ToolStripMenuItem()
        Me.ExitRFIDTerminal = New System.Windows.Forms.ToolStripMenuItem()
        Me.ContextMenuStrip2 = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.ExitToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.NotifyIcon1 = New System.Windows.Forms.NotifyIcon(Me.components)
        Me.components.Add(Me.NotifyIcon1) 'Mono's NotifyIcon(container) does not add itself
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.BackgroundWorker1 = New System.ComponentModel.BackgroundWorker()
        Me.BackgroundWorker2 = New System.ComponentModel.BackgroundWorker()
        Me.BackgroundWorkerFTDI = New System.ComponentModel.BackgroundWorker()
        Me.BackgroundWorkerInRFID = New System.ComponentModel.BackgroundWorker()
        Me.BackgroundWorkerFulomat = New System.ComponentModel.BackgroundWorker()
        Me.BackgroundWorkerMySql = New System.ComponentModel.BackgroundWorker()
        Me.FolderBrowserDialog1 = New System.Windows.Forms.FolderBrowserDialog()
        Me.SerialFuelomat = New System.IO.Ports.SerialPort(Me.components)
        Me.FileSystemWatcher1 = New System.IO.FileSystemWatcher()
        Me.Timer1 = New System.Windows.Forms.Timer(Me.components)
        Me.TimerOnline = New System.Windows.Forms.Timer(Me.components)
        Me.TimerFTDI = New System.Windows.Forms.Timer(Me.components)
        Me.TimerDelayRFID = New System.Windows.Forms.Timer(Me.components)
        Me.TimerFulomat = New System.Windows.Forms.Timer(Me.components)
        Me.TimerMySql = New System.Windows.Forms.Timer(Me.components)
        Me.TimerStopwatchReader = New System.Windows.Forms.Timer(Me.components)
        CType(Me.FileSystemWatcher1, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.DataGridDisplays, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.MainTab.Dock = System.Windows.Forms.DockStyle.Fill
        Me.MainTab.Controls.AddRange(New System.Windows.Forms.Control() {Me.TabTrafic, Me.TCP_Cliend, Me.ReaderSet, Me.MySQL, Me.Fuelomat, Me.Terminal, Me.LedSigns, Me.Attendance})
        Me.TabTrafic.Text = "Traffic"
        Me.TabTrafic.Controls.AddRange(New System.Windows.Forms.Control() {Me.ListBox1, Me.ButClearList, Me.Button3, Me.ButtonDir, Me.CheckDataMonitor, Me.LinkLabel1, Me.LinkAbout, Me.Label28, Me.LabelDataOut, Me.LabelDataIn})
        Me.ListBox1.Location = New System.Drawing.Point(6, 6)
        Me.ListBox1.Size = New System.Drawing.Size(730, 380)
        Me.ButClearList.Location = New System.Drawing.Point(6, 392)
        Me.ButClearList.Text = "Clear"
        Me.Button3.Location = New System.Drawing.Point(87, 392)
        Me.Button3.Text = "Log file"
        Me.ButtonDir.Location = New System.Drawing.Point(168, 392)
        Me.ButtonDir.Text = "Folder"
        Me.CheckDataMonitor.Location = New System.Drawing.Point(260, 395)
        Me.CheckDataMonitor.Text = "Data monitor"
        Me.LinkLabel1.Location = New System.Drawing.Point(540, 397)
        Me.LinkLabel1.Text = "Website"
        Me.LinkAbout.Location = New System.Drawing.Point(640, 397)
        Me.LinkAbout.Text = "About"
        Me.Label28.Location = New System.Drawing.Point(6, 424)
        Me.Label28.Text = "Data out / in"
        Me.LabelDataOut.Location = New System.Drawing.Point(110, 424)
        Me.LabelDataOut.Size = New System.Drawing.Size(626, 18)
        Me.LabelDataIn.Location = New System.Drawing.Point(110, 444)
        Me.LabelDataIn.Size = New System.Drawing.Size(626, 18)
        Me.TCP_Cliend.Text = "Console"
        Me.TCP_Cliend.Controls.AddRange(New System.Windows.Forms.Control() {Me.GroupServerSettings})
        Me.GroupServerSettings.Location = New System.Drawing.Point(6, 6)
        Me.GroupServerSettings.Size = New System.Drawing.Size(440, 250)
        Me.GroupServerSettings.Text = "Console server"
        Me.GroupServerSettings.Controls.AddRange(New System.Windows.Forms.Control() {Me.CheckTCPCliect, Me.Label1, Me.txtIP, Me.Label2, Me.TxtPort, Me.LblHost, Me.CheckPassword, Me.TextPassword, Me.ButtPassword, Me.ServerSamePC, Me.CheckPointCheck, Me.btnconnect, Me.btnsend, Me.btndisconnect})
        Me.CheckTCPCliect.Location = New System.Drawing.Point(10, 20)
        Me.CheckTCPCliect.Text = "Connect to console"
        Me.CheckTCPCliect.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(10, 50)
        Me.Label1.Text = "IP address"
        Me.txtIP.Location = New System.Drawing.Point(110, 47)
        Me.Label2.Location = New System.Drawing.Point(10, 78)
        Me.Label2.Text = "Port"
        Me.TxtPort.Location = New System.Drawing.Point(110, 75)
        Me.LblHost.Location = New System.Drawing.Point(10, 106)
        Me.LblHost.Size = New System.Drawing.Size(300, 23)
        Me.LblHost.Text = "Host:"
        Me.CheckPassword.Location = New System.Drawing.Point(10, 132)
        Me.CheckPassword.Text = "Password"
        Me.TextPassword.Location = New System.Drawing.Point(110, 130)
        Me.ButtPassword.Location = New System.Drawing.Point(220, 128)
        Me.ButtPassword.Text = "Set"
        Me.ServerSamePC.Location = New System.Drawing.Point(10, 160)
        Me.ServerSamePC.Text = "Server on this PC"
        Me.ServerSamePC.AutoSize = True
        Me.CheckPointCheck.Location = New System.Drawing.Point(10, 186)
        Me.CheckPointCheck.Text = "CheckPoint mode"
        Me.CheckPointCheck.AutoSize = True
        Me.btnconnect.Location = New System.Drawing.Point(330, 20)
        Me.btnconnect.Text = "Connect"
        Me.btnsend.Location = New System.Drawing.Point(330, 50)
        Me.btnsend.Text = "Send"
        Me.btndisconnect.Location = New System.Drawing.Point(330, 80)
        Me.btndisconnect.Text = "Disconnect"
        Me.ReaderSet.Text = "Readers"
        Me.ReaderSet.Controls.AddRange(New System.Windows.Forms.Control() {Me.GroupBox_Reader_Settings, Me.CheckScanEnable, Me.CheckMultiReader, Me.RadioV2, Me.RadioV3, Me.ButtonReset, Me.GroupBoxV3, Me.GroupReaders, Me.GroupInReader, Me.GroupTempReader, Me.GroupBox1})
        Me.GroupBox_Reader_Settings.Location = New System.Drawing.Point(6, 6)
        Me.GroupBox_Reader_Settings.Size = New System.Drawing.Size(230, 130)
        Me.GroupBox_Reader_Settings.Text = "Reader address"
        Me.GroupBox_Reader_Settings.Controls.AddRange(New System.Windows.Forms.Control() {Me.Label5, Me.TextBox_Addr, Me.Label6, Me.TextNewAddr, Me.Label7, Me.TextNewTimeout, Me.Button_Set_Reader, Me.Button_Test})
        Me.Label5.Location = New System.Drawing.Point(8, 20)
        Me.Label5.Text = "Address"
        Me.TextBox_Addr.Location = New System.Drawing.Point(110, 17)
        Me.Label6.Location = New System.Drawing.Point(8, 46)
        Me.Label6.Text = "New address"
        Me.TextNewAddr.Location = New System.Drawing.Point(110, 43)
        Me.Label7.Location = New System.Drawing.Point(8, 72)
        Me.Label7.Text = "Timeout"
        Me.TextNewTimeout.Location = New System.Drawing.Point(110, 69)
        Me.Button_Set_Reader.Location = New System.Drawing.Point(8, 98)
        Me.Button_Set_Reader.Text = "Set"
        Me.Button_Test.Location = New System.Drawing.Point(90, 98)
        Me.Button_Test.Text = "Test"
        Me.CheckScanEnable.Location = New System.Drawing.Point(10, 144)
        Me.CheckScanEnable.Text = "Scan readers"
        Me.CheckMultiReader.Location = New System.Drawing.Point(10, 168)
        Me.CheckMultiReader.Text = "Multi reader"
        Me.RadioV2.Location = New System.Drawing.Point(10, 192)
        Me.RadioV2.Text = "V2"
        Me.RadioV3.Location = New System.Drawing.Point(120, 192)
        Me.RadioV3.Text = "V3"
        Me.ButtonReset.Location = New System.Drawing.Point(10, 218)
        Me.ButtonReset.Text = "Reset"
        Me.GroupBoxV3.Location = New System.Drawing.Point(6, 250)
        Me.GroupBoxV3.Size = New System.Drawing.Size(230, 105)
        Me.GroupBoxV3.Text = "V3 display texts"
        Me.GroupBoxV3.Controls.AddRange(New System.Windows.Forms.Control() {Me.Label3, Me.TextBoxOpenDisplay, Me.Label4, Me.TextBoxLockedDisplay, Me.Label8, Me.TextBoxChoice})
        Me.Label3.Location = New System.Drawing.Point(8, 20)
        Me.Label3.Text = "Open"
        Me.TextBoxOpenDisplay.Location = New System.Drawing.Point(110, 17)
        Me.Label4.Location = New System.Drawing.Point(8, 46)
        Me.Label4.Text = "Locked"
        Me.TextBoxLockedDisplay.Location = New System.Drawing.Point(110, 43)
        Me.Label8.Location = New System.Drawing.Point(8, 72)
        Me.Label8.Text = "Choice"
        Me.TextBoxChoice.Location = New System.Drawing.Point(110, 69)
        Me.GroupReaders.Location = New System.Drawing.Point(242, 6)
        Me.GroupReaders.Size = New System.Drawing.Size(250, 240)
        Me.GroupReaders.Text = "Readers"
        Me.GroupInReader.Location = New System.Drawing.Point(242, 252)
        Me.GroupInReader.Size = New System.Drawing.Size(250, 80)
        Me.GroupInReader.Text = "Desk reader"
        Me.GroupInReader.Controls.AddRange(New System.Windows.Forms.Control() {Me.CheckOfficeRFID, Me.InReaderLED, Me.Label14, Me.LabelInRFID})
        Me.CheckOfficeRFID.Location = New System.Drawing.Point(8, 20)
        Me.CheckOfficeRFID.Text = "Enable"
        Me.InReaderLED.Location = New System.Drawing.Point(210, 20)
        Me.InReaderLED.Size = New System.Drawing.Size(20, 20)
        Me.InReaderLED.SizeMode = System.Windows.Forms.PictureBoxSizeMode.Zoom
        Me.InReaderLED.Image = My.Resources.ledCornerGray
        Me.Label14.Location = New System.Drawing.Point(8, 50)
        Me.Label14.Text = "Card"
        Me.LabelInRFID.Location = New System.Drawing.Point(110, 50)
        Me.GroupTempReader.Location = New System.Drawing.Point(242, 338)
        Me.GroupTempReader.Size = New System.Drawing.Size(250, 60)
        Me.GroupTempReader.Text = "Temperature reader"
        Me.GroupTempReader.Controls.AddRange(New System.Windows.Forms.Control() {Me.Label31, Me.TextBoxTempAddr, Me.ButtReadTemp})
        Me.Label31.Location = New System.Drawing.Point(8, 26)
        Me.Label31.Text = "Address"
        Me.TextBoxTempAddr.Location = New System.Drawing.Point(110, 23)
        Me.TextBoxTempAddr.Size = New System.Drawing.Size(50, 20)
        Me.ButtReadTemp.Location = New System.Drawing.Point(166, 21)
        Me.ButtReadTemp.Text = "Read"
        Me.GroupBox1.Location = New System.Drawing.Point(498, 6)
        Me.GroupBox1.Size = New System.Drawing.Size(240, 300)
        Me.GroupBox1.Text = "Output monitor"
        Me.GroupBox1.Controls.AddRange(New System.Windows.Forms.Control() {Me.Label17, Me.ComboLEDOut, Me.Label18, Me.IndicatorGreen, Me.Label19, Me.OutLED1, Me.Label20, Me.OutLED2, Me.Label21, Me.OutLED3, Me.Label22, Me.OutLED4, Me.Label23, Me.OutLED5, Me.Label24, Me.OutLED6, Me.Label25, Me.OutLED7, Me.Label26, Me.OutLED8})
        Me.Label17.Location = New System.Drawing.Point(8, 22)
        Me.Label17.Text = "Reader"
        Me.ComboLEDOut.Location = New System.Drawing.Point(110, 19)
        Me.ComboLEDOut.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.Label18.Location = New System.Drawing.Point(8, 52)
        Me.Label18.Text = "Green LED"
        Me.IndicatorGreen.Location = New System.Drawing.Point(110, 50)
        Me.IndicatorGreen.Size = New System.Drawing.Size(20, 20)
        Me.IndicatorGreen.SizeMode = System.Windows.Forms.PictureBoxSizeMode.Zoom
        Me.IndicatorGreen.Image = My.Resources.ledCornerGray
        Me.Label19.Location = New System.Drawing.Point(8, 78)
        Me.Label19.Text = "Output 1"
        Me.OutLED1.Location = New System.Drawing.Point(110, 76)
        Me.OutLED1.Size = New System.Drawing.Size(20, 20)
        Me.OutLED1.SizeMode = System.Windows.Forms.PictureBoxSizeMode.Zoom
        Me.OutLED1.Image = My.Resources.ledCornerGray
        Me.Label20.Location = New System.Drawing.Point(8, 104)
        Me.Label20.Text = "Output 2"
        Me.OutLED2.Location = New System.Drawing.Point(110, 102)
        Me.OutLED2.Size = New System.Drawing.Size(20, 20)
        Me.OutLED2.SizeMode = System.Windows.Forms.PictureBoxSizeMode.Zoom
        Me.OutLED2.Image = My.Resources.ledCornerGray
        Me.Label21.Location = New System.Drawing.Point(8, 130)
        Me.Label21.Text = "Output 3"
        Me.OutLED3.Location = New System.Drawing.Point(110, 128)
        Me.OutLED3.Size = New System.Drawing.Size(20, 20)
        Me.OutLED3.SizeMode = System.Windows.Forms.PictureBoxSizeMode.Zoom
        Me.OutLED3.Image = My.Resources.ledCornerGray
        Me.Label22.Location = New System.Drawing.Point(8, 156)
        Me.Label22.Text = "Output 4"
        Me.OutLED4.Location = New System.Drawing.Point(110, 154)
        Me.OutLED4.Size = New System.Drawing.Size(20, 20)
        Me.OutLED4.SizeMode = System.Windows.Forms.PictureBoxSizeMode.Zoom
        Me.OutLED4.Image = My.Resources.ledCornerGray
        Me.Label23.Location = New System.Drawing.Point(8, 182)
        Me.Label23.Text = "Output 5"
        Me.OutLED5.Location = New System.Drawing.Point(110, 180)
        Me.OutLED5.Size = New System.Drawing.Size(20, 20)
        Me.OutLED5.SizeMode = System.Windows.Forms.PictureBoxSizeMode.Zoom
        Me.OutLED5.Image = My.Resources.ledCornerGray
        Me.Label24.Location = New System.Drawing.Point(8, 208)
        Me.Label24.Text = "Output 6"
        Me.OutLED6.Location = New System.Drawing.Point(110, 206)
        Me.OutLED6.Size = New System.Drawing.Size(20, 20)
        Me.OutLED6.SizeMode = System.Windows.Forms.PictureBoxSizeMode.Zoom
        Me.OutLED6.Image = My.Resources.ledCornerGray
        Me.Label25.Location = New System.Drawing.Point(8, 234)
        Me.Label25.Text = "Output 7"
        Me.OutLED7.Location = New System.Drawing.Point(110, 232)
        Me.OutLED7.Size = New System.Drawing.Size(20, 20)
        Me.OutLED7.SizeMode = System.Windows.Forms.PictureBoxSizeMode.Zoom
        Me.OutLED7.Image = My.Resources.ledCornerGray
        Me.Label26.Location = New System.Drawing.Point(8, 260)
        Me.Label26.Text = "Output 8"
        Me.OutLED8.Location = New System.Drawing.Point(110, 258)
        Me.OutLED8.Size = New System.Drawing.Size(20, 20)
        Me.OutLED8.SizeMode = System.Windows.Forms.PictureBoxSizeMode.Zoom
        Me.OutLED8.Image = My.Resources.ledCornerGray
        Me.MySQL.Text = "MySQL"
        Me.MySQL.Controls.AddRange(New System.Windows.Forms.Control() {Me.Label9, Me.TextMySQLServer, Me.Label10, Me.TextDatabase, Me.Label11, Me.TextDbUser, Me.Label12, Me.TextDbPassword, Me.Label13, Me.LedMySQLServer, Me.CheckMySQL, Me.ButMySQLOpen, Me.ButtMySQLClose, Me.BtnXMLFolder, Me.LabelXMLPath, Me.Button1})
        Me.Label9.Location = New System.Drawing.Point(10, 13)
        Me.Label9.Text = "Server"
        Me.TextMySQLServer.Location = New System.Drawing.Point(110, 10)
        Me.Label10.Location = New System.Drawing.Point(10, 39)
        Me.Label10.Text = "Database"
        Me.TextDatabase.Location = New System.Drawing.Point(110, 36)
        Me.Label11.Location = New System.Drawing.Point(10, 65)
        Me.Label11.Text = "User"
        Me.TextDbUser.Location = New System.Drawing.Point(110, 62)
        Me.Label12.Location = New System.Drawing.Point(10, 91)
        Me.Label12.Text = "Password"
        Me.TextDbPassword.Location = New System.Drawing.Point(110, 88)
        Me.TextDbPassword.PasswordChar = "*"c
        Me.Label13.Location = New System.Drawing.Point(10, 117)
        Me.Label13.Text = "Connection"
        Me.LedMySQLServer.Location = New System.Drawing.Point(110, 115)
        Me.LedMySQLServer.Size = New System.Drawing.Size(20, 20)
        Me.LedMySQLServer.SizeMode = System.Windows.Forms.PictureBoxSizeMode.Zoom
        Me.LedMySQLServer.Image = My.Resources.ledCornerGray
        Me.CheckMySQL.Location = New System.Drawing.Point(10, 143)
        Me.CheckMySQL.Text = "Enable MySQL"
        Me.ButMySQLOpen.Location = New System.Drawing.Point(10, 170)
        Me.ButMySQLOpen.Text = "Open"
        Me.ButtMySQLClose.Location = New System.Drawing.Point(91, 170)
        Me.ButtMySQLClose.Text = "Close"
        Me.BtnXMLFolder.Location = New System.Drawing.Point(10, 205)
        Me.BtnXMLFolder.Text = "XML folder"
        Me.LabelXMLPath.Location = New System.Drawing.Point(10, 235)
        Me.LabelXMLPath.AutoSize = True
        Me.LabelXMLPath.Text = "Folder Path:"
        Me.Button1.Location = New System.Drawing.Point(10, 260)
        Me.Button1.Text = "Scan folder"
        Me.Fuelomat.Text = "Fuelomat"
        Me.Fuelomat.Controls.AddRange(New System.Windows.Forms.Control() {Me.GroupFuelomat})
        Me.GroupFuelomat.Location = New System.Drawing.Point(6, 6)
        Me.GroupFuelomat.Size = New System.Drawing.Size(730, 440)
        Me.GroupFuelomat.Text = "Fuelomat"
        Me.GroupFuelomat.Controls.AddRange(New System.Windows.Forms.Control() {Me.ComboComFuelomat, Me.CheckFuelomat, Me.FuelomatLED, Me.Label15, Me.FuelomatID, Me.Label16, Me.FuelomatPass, Me.TextTest, Me.TextIDTest, Me.Button2, Me.ListBoxFuelomat, Me.TextInputBuffer})
        Me.ComboComFuelomat.Location = New System.Drawing.Point(10, 20)
        Me.ComboComFuelomat.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.CheckFuelomat.Location = New System.Drawing.Point(140, 22)
        Me.CheckFuelomat.Text = "Enable"
        Me.FuelomatLED.Location = New System.Drawing.Point(240, 22)
        Me.FuelomatLED.Size = New System.Drawing.Size(20, 20)
        Me.FuelomatLED.SizeMode = System.Windows.Forms.PictureBoxSizeMode.Zoom
        Me.FuelomatLED.Image = My.Resources.ledCornerGray
        Me.Label15.Location = New System.Drawing.Point(10, 52)
        Me.Label15.Text = "ID"
        Me.FuelomatID.Location = New System.Drawing.Point(110, 49)
        Me.Label16.Location = New System.Drawing.Point(10, 78)
        Me.Label16.Text = "Password"
        Me.FuelomatPass.Location = New System.Drawing.Point(110, 75)
        Me.TextTest.Location = New System.Drawing.Point(10, 106)
        Me.TextIDTest.Location = New System.Drawing.Point(116, 106)
        Me.TextIDTest.Size = New System.Drawing.Size(40, 20)
        Me.Button2.Location = New System.Drawing.Point(162, 104)
        Me.Button2.Text = "Send key"
        Me.ListBoxFuelomat.Location = New System.Drawing.Point(10, 136)
        Me.ListBoxFuelomat.Size = New System.Drawing.Size(350, 290)
        Me.TextInputBuffer.Location = New System.Drawing.Point(370, 20)
        Me.TextInputBuffer.Multiline = True
        Me.TextInputBuffer.Size = New System.Drawing.Size(350, 406)
        Me.Terminal.Text = "Terminal"
        Me.Terminal.Controls.AddRange(New System.Windows.Forms.Control() {Me.TerminalEnable, Me.ButtonOpenTerminal})
        Me.TerminalEnable.Location = New System.Drawing.Point(10, 10)
        Me.TerminalEnable.Text = "Enable terminal"
        Me.TerminalEnable.AutoSize = True
        Me.ButtonOpenTerminal.Location = New System.Drawing.Point(10, 40)
        Me.ButtonOpenTerminal.Text = "Open"
        Me.LedSigns.Text = "LED signs"
        Me.LedSigns.Controls.AddRange(New System.Windows.Forms.Control() {Me.GroupBox2, Me.GroupSigns})
        Me.GroupBox2.Location = New System.Drawing.Point(6, 6)
        Me.GroupBox2.Size = New System.Drawing.Size(220, 140)
        Me.GroupBox2.Text = "Sign address"
        Me.GroupBox2.Controls.AddRange(New System.Windows.Forms.Control() {Me.Label27, Me.TextBoxAdd, Me.Label29, Me.TextBoxNewAdd, Me.ButtonTestDisplay, Me.ButtonSetDisplay, Me.Label30, Me.TextBoxTest})
        Me.Label27.Location = New System.Drawing.Point(8, 22)
        Me.Label27.Text = "Address"
        Me.TextBoxAdd.Location = New System.Drawing.Point(110, 19)
        Me.Label29.Location = New System.Drawing.Point(8, 48)
        Me.Label29.Text = "New address"
        Me.TextBoxNewAdd.Location = New System.Drawing.Point(110, 45)
        Me.ButtonTestDisplay.Location = New System.Drawing.Point(8, 74)
        Me.ButtonTestDisplay.Text = "Test"
        Me.ButtonSetDisplay.Location = New System.Drawing.Point(90, 74)
        Me.ButtonSetDisplay.Text = "Set"
        Me.Label30.Location = New System.Drawing.Point(8, 108)
        Me.Label30.Text = "Reply"
        Me.TextBoxTest.Location = New System.Drawing.Point(110, 105)
        Me.GroupSigns.Location = New System.Drawing.Point(232, 6)
        Me.GroupSigns.Size = New System.Drawing.Size(506, 440)
        Me.GroupSigns.Text = "Signs"
        Me.GroupSigns.Controls.AddRange(New System.Windows.Forms.Control() {Me.DataGridDisplays, Me.BtnSaveDisplays, Me.ButClearTableSigns})
        Me.DataGridDisplays.Location = New System.Drawing.Point(6, 20)
        Me.DataGridDisplays.Size = New System.Drawing.Size(494, 380)
        Me.DataGridDisplays.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.Enable, Me.Address, Me.Tank, Me.Display})
        Me.BtnSaveDisplays.Location = New System.Drawing.Point(6, 408)
        Me.BtnSaveDisplays.Text = "Save"
        Me.ButClearTableSigns.Location = New System.Drawing.Point(87, 408)
        Me.ButClearTableSigns.Text = "Clear"
        Me.Enable.HeaderText = "Enable"
        Me.Address.HeaderText = "Address"
        Me.Tank.HeaderText = "Tank"
        Me.Display.HeaderText = "Display"
        Me.Display.ReadOnly = True
        Me.Attendance.Text = "Attendance"
        Me.Attendance.Controls.AddRange(New System.Windows.Forms.Control() {Me.Label32, Me.AppHost, Me.Label33, Me.TokenTextBox, Me.Label34, Me.OnlineAttendance, Me.CheckAttendance, Me.CheckGetRFID, Me.GetRFIDTextBox, Me.GetRefresh, Me.TestButt, Me.ListEmployee})
        Me.Label32.Location = New System.Drawing.Point(10, 13)
        Me.Label32.Text = "Host"
        Me.AppHost.Location = New System.Drawing.Point(110, 10)
        Me.AppHost.Size = New System.Drawing.Size(300, 20)
        Me.Label33.Location = New System.Drawing.Point(10, 39)
        Me.Label33.Text = "Token"
        Me.TokenTextBox.Location = New System.Drawing.Point(110, 36)
        Me.TokenTextBox.Size = New System.Drawing.Size(300, 20)
        Me.Label34.Location = New System.Drawing.Point(10, 65)
        Me.Label34.Text = "Online"
        Me.OnlineAttendance.Location = New System.Drawing.Point(110, 63)
        Me.OnlineAttendance.Size = New System.Drawing.Size(20, 20)
        Me.OnlineAttendance.SizeMode = System.Windows.Forms.PictureBoxSizeMode.Zoom
        Me.OnlineAttendance.Image = My.Resources.ledCornerGray
        Me.CheckAttendance.Location = New System.Drawing.Point(10, 90)
        Me.CheckAttendance.Text = "Enable attendance"
        Me.CheckAttendance.AutoSize = True
        Me.CheckGetRFID.Location = New System.Drawing.Point(10, 116)
        Me.CheckGetRFID.Text = "Get RFID"
        Me.GetRFIDTextBox.Location = New System.Drawing.Point(110, 114)
        Me.GetRefresh.Location = New System.Drawing.Point(10, 145)
        Me.GetRefresh.Text = "Refresh"
        Me.TestButt.Location = New System.Drawing.Point(91, 145)
        Me.TestButt.Text = "Test"
        Me.ListEmployee.Location = New System.Drawing.Point(420, 10)
        Me.ListEmployee.Size = New System.Drawing.Size(316, 440)
        Me.StatusStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ToolStripStatusLabel1, Me.ToolStripStatusLabel2, Me.ToolStripConsole, Me.ToolStripUSB})
        Me.ToolStripConsole.Image = My.Resources.ledCornerGray
        Me.ToolStripConsole.Text = "Console"
        Me.ToolStripUSB.Image = My.Resources.ledCornerGray
        Me.ToolStripUSB.Text = "USB"
        Me.ContextMenuStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.OpenRFIDForm, Me.ExitRFIDTerminal})
        Me.OpenRFIDForm.Text = "Open"
        Me.ExitRFIDTerminal.Text = "Exit"
        Me.ContextMenuStrip2.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ExitToolStripMenuItem})
        Me.ExitToolStripMenuItem.Text = "Exit"
        Me.NotifyIcon1.Icon = System.Drawing.SystemIcons.Application
        Me.NotifyIcon1.Text = "RFID terminal"
        Me.NotifyIcon1.Visible = True
        Me.NotifyIcon1.ContextMenuStrip = Me.ContextMenuStrip1
        Me.FileSystemWatcher1.Filter = "*.xml"
        Me.FileSystemWatcher1.SynchronizingObject = Me
        Me.Timer1.Interval = 200
        Me.TimerOnline.Interval = 3000
        Me.TimerFTDI.Interval = 1000
        Me.TimerDelayRFID.Interval = 1000
        Me.TimerFulomat.Interval = 3000
        Me.TimerMySql.Interval = 10000
        Me.TimerStopwatchReader.Interval = 200
        Me.ClientSize = New System.Drawing.Size(760, 520)
        Me.Controls.Add(Me.MainTab)
        Me.Controls.Add(Me.StatusStrip1)
        Me.Text = "RFID terminal"
        CType(Me.FileSystemWatcher1, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.DataGridDisplays, System.ComponentModel.ISupportInitialize).EndInit()
    End Sub

End Class
