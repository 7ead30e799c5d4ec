' Prepares the main terminal form when it loads. It creates per-user Settings, Log and Time
' folders under the application data path and sizes the read buffer and per-reader arrays. It
' builds one reader checkbox per Got_RFID entry and fills the selection lists. It then restores
' each control from values saved with GetSetting under the "RFID_Terminal" name. The four timers
' start only after all fields and controls hold their restored values.
Imports System.Deployment.Application
Imports System.Data.SqlClient
Imports System.Data.SqlTypes
Imports System.Runtime.InteropServices.Marshal

Imports RFID_terminal.Publics
Imports System.Net
Imports System.Net.Sockets
Imports System.IO.Ports
Imports System.IO
Imports System.Timers


<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class FrmMain
    Inherits System.Windows.Forms.Form



    Public SettingsFolder As String 'Data saving path 
    Public LogFolder As String 'Erorr log save dir
    Public TimeFolder As String 'Folder for time, date files for swithing folders daily
    Public FuelomatBusy As Boolean ' Flag to stop awto update while inpoot buffer is being read
    Public FueloBuffer As String ' For future fuelomat imput 
    'Long USB RFID check 
    Public LongUSBFound As Boolean
    Public LongUSBDescr As Boolean
    Public BackgroundWorker2_type As String

    'For termanal online check
    Public Auto_Ping As Boolean '// Auto ping flag
    Public Auto_Ping_Count As Integer '//ping counter How many ping fail then close connection
    Public Received_Ping As String '// Recives ping answer
    'socket var 
    Dim PacketServer As String
    Public Remote_server_connected As Boolean ' Flag for connected, no connected
    Public LostConnectionLog As Boolean
    'MY SQL
    Public MySQLFirstScan As Boolean
    Public MySQLNeedsScan As Boolean
    'XML
    Public FileBusy As Boolean
    Public LastFile As String
    Public BRW_mySQL_Index As String

    Private addr() As IPAddress
    Private client As TcpClient

    ''' <summary>
    ''' Upper bound for readBuffer; the load handler allocates exactly this many bytes.
    ''' </summary>
    Private Const BYTES_TO_READ As Integer = 1024
    Private readBuffer() As Byte
    Private strHostName As String
    Private strHostIP As String

    'VAR's 
    '--------------------------------------
    Dim checkReader As List(Of CheckBox)
    Dim checkDisplay As List(Of CheckBox) ' For display Serial
    'Gui
    Public ComboDisplayAddress As List(Of ComboBox)
    Public ComboDisplayProduct As List(Of ComboBox)
    Private ReceivedRFID1 As ReceivedRFID
    ''' <summary>
    ''' Holds one time per Got_RFID entry, at the same index. Until assigned, each element is
    ''' DateTime.MinValue.
    ''' </summary>
    Public LastRFIDTime() As DateTime
    Private values As Object

    'timers
    Dim FmWatch As System.Diagnostics.Stopwatch
    ''' <summary>
    ''' ReaderStopwatch0 to ReaderStopwatch7 are only created, not started, during load.
    ''' </summary>
    Public ReaderStopwatch0 As System.Diagnostics.Stopwatch
    Public ReaderStopwatch1 As System.Diagnostics.Stopwatch
    Public ReaderStopwatch2 As System.Diagnostics.Stopwatch
    Public ReaderStopwatch3 As System.Diagnostics.Stopwatch
    Public ReaderStopwatch4 As System.Diagnostics.Stopwatch
    Public ReaderStopwatch5 As System.Diagnostics.Stopwatch
    Public ReaderStopwatch6 As System.Diagnostics.Stopwatch
    Public ReaderStopwatch7 As System.Diagnostics.Stopwatch

    'Būtina Windows Form Designer
    Private components As System.ComponentModel.IContainer

    Friend WithEvents Label33 As System.Windows.Forms.Label
    Friend WithEvents TokenTextBox As System.Windows.Forms.TextBox
    Friend WithEvents OnlineAttendance As System.Windows.Forms.PictureBox
    Friend WithEvents Label34 As System.Windows.Forms.Label

    ''' <summary>
    ''' Restores the previous session. The order matters: folders and arrays first, then controls,
    ''' then timers, so nothing a timer reaches is still unset.
    ''' </summary>
    Private Sub FrmMain_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        'Folders for settings, logs and time files
        Dim DataFolder As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "RFID_Terminal")
        ' CreateDirectory returns the existing folder when it is already there, so repeated runs
        ' do not fail. The trailing separator lets callers append a file name directly.
        SettingsFolder = Directory.CreateDirectory(Path.Combine(DataFolder, "Settings")).FullName & Path.DirectorySeparatorChar
        LogFolder = Directory.CreateDirectory(Path.Combine(DataFolder, "Log")).FullName & Path.DirectorySeparatorChar
        TimeFolder = Directory.CreateDirectory(Path.Combine(DataFolder, "Time")).FullName & Path.DirectorySeparatorChar

        ' A VB array upper bound is inclusive, so BYTES_TO_READ - 1 gives 1024 elements.
        ReDim readBuffer(BYTES_TO_READ - 1)
        ReDim LastRFIDTime(Got_RFID.Length - 1)
        FmWatch = New Stopwatch
        ReaderStopwatch0 = New Stopwatch
        ReaderStopwatch1 = New Stopwatch
        ReaderStopwatch2 = New Stopwatch
        ReaderStopwatch3 = New Stopwatch
        ReaderStopwatch4 = New Stopwatch
        ReaderStopwatch5 = New Stopwatch
        ReaderStopwatch6 = New Stopwatch
        ReaderStopwatch7 = New Stopwatch
        FueloBuffer = ""

        'One checkbox per reader address
        checkReader = New List(Of CheckBox)
        ' Reader numbers are 1-based for display, but the setting keys use Reader - 1. The boxes
        ' are laid out seven per column; reader 9, for example, sits in column 8 \ 7 = 1 (x = 70)
        ' and row 8 Mod 7 = 1 (y = 42).
        For Reader = 1 To Got_RFID.Length
            Dim Box As New CheckBox With {.Text = CStr(Reader), .AutoSize = True,
                .Location = New Point(10 + ((Reader - 1) \ 7) * 60, 20 + ((Reader - 1) Mod 7) * 22),
                .Checked = CBool(GetSetting("RFID_Terminal", "StartUp", "CheckReader" & (Reader - 1), "False"))}
            GroupReaders.Controls.Add(Box)
            checkReader.Add(Box)
            ' The handler is attached after Checked is set in the initializer, so restoring saved
            ' state does not raise CheckReader_Checked.
            AddHandler Box.CheckedChanged, AddressOf CheckReader_Checked
            ' Item index i in ComboLEDOut refers to reader i + 1. The saved ComboLEDOut index
            ' below relies on this order.
            ComboLEDOut.Items.Add("Reader " & Reader)
        Next
        For Sign = 1 To 99
            Address.Items.Add(CStr(Sign))
        Next
        ' The loop starts at 1, so Tanks(0) gets no entry, and the list holds Tanks.Length - 1
        ' items.
        For TankNr = 1 To Tanks.Length - 1
            Tank.Items.Add(CStr(TankNr))
        Next
        ' Port names are read only once, at startup; ports plugged in later do not appear.
        ComboComFuelomat.Items.AddRange(SerialPort.GetPortNames())

        'Settings of the last run
        txtIP.Text = GetSetting("RFID_Terminal", "StartUp", "txtIP", "127.0.0.1")
        TxtPort.Text = GetSetting("RFID_Terminal", "StartUp", "TxtPort", "4000")
        TextPassword.Text = GetSetting("RFID_Terminal", "StartUp", "TextPassword", "")
        TextBoxOpenDisplay.Text = GetSetting("RFID_Terminal", "StartUp", "TextBoxOpenDisplay", "")
        TextBoxLockedDisplay.Text = GetSetting("RFID_Terminal", "StartUp", "TextBoxLockedDisplay", "")
        TextBoxChoice.Text = GetSetting("RFID_Terminal", "StartUp", "TextBoxChoice", "")
        TextMySQLServer.Text = GetSetting("RFID_Terminal", "StartUp", "TextMySQLServer", "localhost")
        TextDatabase.Text = GetSetting("RFID_Terminal", "StartUp", "TextDatabase", "")
        TextDbUser.Text = GetSetting("RFID_Terminal", "StartUp", "TextDbUser", "")
        TextDbPassword.Text = GetSetting("RFID_Terminal", "StartUp", "TextDbPassword", "")
        FuelomatID.Text = GetSetting("RFID_Terminal", "StartUp", "FuelomatID", "")
        FuelomatPass.Text = GetSetting("RFID_Terminal", "StartUp", "FuelomatPass", "")
        AppHost.Text = GetSetting("RFID_Terminal", "StartUp", "AppHost", "")
        TokenTextBox.Text = GetSetting("RFID_Terminal", "StartUp", "TokenTextBox", "")

        Folder_transactions = GetSetting("RFID_Terminal", "StartUp", "Folder_XML", "")
        ' If the saved folder no longer exists, the watcher stays disabled and the path label
        ' keeps its designer text.
        If Directory.Exists(Folder_transactions) Then
            FileSystemWatcher1.Path = Folder_transactions
            FileSystemWatcher1.EnableRaisingEvents = True
            LabelXMLPath.Text = "Folder Path: " & FileSystemWatcher1.Path
        End If

        ' The value is a zero-based index into the reader list built above.
        ComboLEDOut.SelectedIndex = CInt(GetSetting("RFID_Terminal", "StartUp", "ComboLEDOut", "0"))
        Dim PortIndex As Integer = CInt(GetSetting("RFID_Terminal", "StartUp", "ComboComFuelomat", "-1"))
        ' Ports can disappear between runs, so the saved index is applied only while it is below
        ' the current count. If 3 was saved and only 2 ports exist, nothing is selected. The
        ' default -1 also leaves no selection.
        If PortIndex < ComboComFuelomat.Items.Count Then ComboComFuelomat.SelectedIndex = PortIndex

        ' Any stored value other than "V3", including a missing one, selects V2.
        If GetSetting("RFID_Terminal", "StartUp", "GlobalReaderType", "V2") = "V3" Then RadioV3.Checked = True Else RadioV2.Checked = True

        CheckPassword.Checked = CBool(GetSetting("RFID_Terminal", "StartUp", "CheckPassword", "False"))
        CheckPointCheck.Checked = CBool(GetSetting("RFID_Terminal", "StartUp", "CheckPointCheck", "False"))
        CheckMultiReader.Checked = CBool(GetSetting("RFID_Terminal", "StartUp", "CheckMultiReader", "False"))
        CheckScanEnable.Checked = CBool(GetSetting("RFID_Terminal", "StartUp", "CheckScanEnable", "False"))
        CheckDataMonitor.Checked = CBool(GetSetting("RFID_Terminal", "StartUp", "CheckDataMonitor", "False"))
        CheckOfficeRFID.Checked = CBool(GetSetting("RFID_Terminal", "StartUp", "CheckOfficeRFID", "False"))
        TerminalEnable.Checked = CBool(GetSetting("RFID_Terminal", "StartUp", "TerminalEnable", "False"))
        CheckAttendance.Checked = CBool(GetSetting("RFID_Terminal", "StartUp", "CheckAttendance", "False"))
        CheckTCPCliect.Checked = CBool(GetSetting("RFID_Terminal", "StartUp", "CheckTCPCliect", "False"))
        CheckFuelomat.Checked = CBool(GetSetting("RFID_Terminal", "StartUp", "CheckFuelomat", "False"))
        ' CheckMySQL is read from the "MySQL" section, not "StartUp", so it must be saved under
        ' that same section.
        CheckMySQL.Checked = CBool(GetSetting("RFID_Terminal", "MySQL", "CheckMySQL", "False"))

        'The LED signs table
        For Row = 0 To CInt(GetSetting("RFID_Terminal", "Displays", "Count", "0")) - 1
            Dim Cells() As String = GetSetting("RFID_Terminal", "Displays", "Row" & Row, "False;1;1").Split(";"c)
            DataGridDisplays.Rows.Add(CBool(Cells(0)), Cells(1), Cells(2))
        Next

        ' The timers start last, after every field and control above has been initialized.
        Timer1.Start()
        TimerOnline.Start()
        TimerFTDI.Start()
        TimerStopwatchReader.Start()

        ' Logged only after the whole restore has completed.
        WriteLongMessage("Program", "Program started.")

    End Sub


End Class
