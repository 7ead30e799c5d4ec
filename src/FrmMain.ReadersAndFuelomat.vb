Imports System.IO
Imports System.Net.Sockets
Imports System.ComponentModel

Partial Public Class FrmMain
    Inherits System.Windows.Forms.Form

    'Fuelomat variables

    'TCP connection variable


#Region "Form Contols"

    '*********************************************************
    '*** Read and monitor traffic on main screen
    '*********************************************************
    Private Sub CheckOutMonitor(Reader As Integer, GreenLED As String, relay1 As String, relay2 As String, relay3 As String, relay4 As String)

        ' ComboLEDOut's index is 0-based and readers are 1-based, so index 0 shows reader 1. Only
        ' the exact text "on" lights an LED; anything else shows gray.
        If ComboLEDOut.SelectedIndex = Reader - 1 Then

            'Update van de data op de controls van het veld
            If GreenLED = "on" Then IndicatorGreen.Image = My.Resources.ledCornerGreen Else IndicatorGreen.Image = My.Resources.ledCornerGray

            If relay1 = "on" Then OutLED1.Image = My.Resources.ledCornerGreen Else OutLED1.Image = My.Resources.ledCornerGray
            If relay2 = "on" Then OutLED2.Image = My.Resources.ledCornerGreen Else OutLED2.Image = My.Resources.ledCornerGray
            If relay3 = "on" Then OutLED3.Image = My.Resources.ledCornerGreen Else OutLED3.Image = My.Resources.ledCornerGray
            If relay4 = "on" Then OutLED4.Image = My.Resources.ledCornerGreen Else OutLED4.Image = My.Resources.ledCornerGray

        End If


    End Sub

#End Region

#Region "Routines"


    '*****************************************************************
    '*** List and Log system messages
    '*****************************************************************

    Public Sub WriteLongMessage(Optional Item As String = "System Message", Optional Message As String = " ")

        'Write the log to file
        writeDebug(Format(Now, "dd/MM/yyyy HH:mm:ss") & "  [" & Item & "]  " & Message)

        ' Callable from any thread. The file write happens on the caller's thread, while both list
        ' updates are marshalled to the UI thread. Selecting the last item scrolls the list to it.
        ' Now is formatted separately for the file and for the list, so the two timestamps can
        ' differ by a second.
        If InvokeRequired Then

            Invoke(New MethodInvoker(Sub() ListBox1.Items.Add(Format(Now, "dd/MM/yyyy HH:mm:ss") & "  [" & Item & "]  " & Message)))
            Invoke(New MethodInvoker(Sub() ListBox1.SelectedIndex = ListBox1.Items.Count - 1))

        Else
            ListBox1.Items.Add(Format(Now, "dd/MM/yyyy HH:mm:ss") & "  [" & Item & "]  " & Message)
            ListBox1.SelectedIndex = ListBox1.Items.Count - 1

        End If


    End Sub

    ''' <summary>
    ''' Writes one log file per month, named from Format(Now, "MM_yy"). LogFolder is prefixed as it
    ''' stands, so it must end with a path separator.
    ''' </summary>
    Private Sub writeDebug(DebString As String)


        Dim MonthLog As String = Format(Now, "MM_yy")
        Dim theFileName As String = LogFolder & "Terminal_Log_" & MonthLog & ".txt"

        'Ensure that real file exists to avoid errors or create it to store data
        If File.Exists(theFileName) = False Then
            ' File.Create returns an open stream, and disposing it at once releases the file
            ' before the StreamWriter opens it.
            File.Create(theFileName).Dispose()
        End If

        'Write data to the real file
        Dim MyFile As New StreamWriter(theFileName, True)
        ' The writer is opened in append mode and closed on every call, so each line reaches disk
        ' straight away.
        MyFile.WriteLine(DebString)
        MyFile.Close()


    End Sub

    Private Sub WriteTimeFile(GotTime As String)


        'file check out
        Dim DayLog As String = Format(Now, "dd_MM_yy")
        ' Writes one CSV file per day, named with the dd_MM_yy form of today. Each row holds a
        ' timestamp, a comma and GotTime.
        Dim TimeFile As String = TimeFolder & "Time_Measure_" & DayLog & ".csv"

        If File.Exists(TimeFile) = False Then
            File.Create(TimeFile).Dispose()

        End If

        Try
            Dim MyFile As New StreamWriter(TimeFile, True)
            MyFile.WriteLine(Format(Now, "dd/MM/yyyy HH:mm:ss") & "," & GotTime)
            MyFile.Close()
        Catch ex As Exception
            WriteLongMessage("Timing file:", ex.Message)
        End Try

    End Sub

    Private Sub Send_TCP_Message(Msg As String)


        ' Without a client the message is dropped silently.
        If client Is Nothing Then
            Exit Sub
        End If

        Try
            ' In normal mode every message ends with "|", the same terminator DoRead splits on. In
            ' CheckPointCheck mode the text goes out bare.
            If CheckPointCheck.Checked = False Then Msg = Msg & "|"

            ' A new StreamWriter wraps the network stream on each call. It is flushed but never
            ' closed, because closing a StreamWriter also closes the stream beneath it.
            Dim Mystream As StreamWriter = New StreamWriter(client.GetStream())
            Mystream.Write(Msg)
            Mystream.Flush()

            ' Connected reflects the last socket operation, so a write that failed shows up here
            ' as a disconnect.
            If client.Connected = False Then ConnectionStatus("Disconnected")

        Catch ex As Exception
            ' The item text carries its own timestamp in addition to the one WriteLongMessage
            ' adds.
            WriteLongMessage(Format(Now, "dd/MM/yyyy HH:mm:ss") & " Send_TCP_Message: ", ex.Message)
        End Try
    End Sub

#End Region

    '*****************************************************************
    '*** control changes routines
    '*****************************************************************

    Private Sub CheckMySQL_CheckedChanged(sender As Object, e As EventArgs) Handles CheckMySQL.CheckedChanged
        ' Stored under the MySQL section rather than StartUp. Ticking connects, creates the table
        ' and starts TimerMySql; unticking closes the connection and stops the timer.
        SaveSetting("RFID_Terminal", "MySQL", "CheckMySQL", CheckMySQL.Checked)
        If CheckMySQL.Checked = True Then

            Call MySQLconnect()

            'Create MySQL table
            Call CreateTable()

            TimerMySql.Enabled = True

        Else

            Call MySQLClose()

            TimerMySql.Enabled = False

        End If
    End Sub

    Private Sub CheckMultiReader_CheckedChanged(sender As Object, e As EventArgs) Handles CheckMultiReader.CheckedChanged

        SaveSetting("RFID_Terminal", "StartUp", "CheckMultiReader", CheckMultiReader.Checked)

    End Sub

    Private Sub txtIP_TextChanged(sender As Object, e As EventArgs) Handles txtIP.TextChanged

        SaveSetting("RFID_Terminal", "StartUp", "txtIP", txtIP.Text)

    End Sub

    Private Sub TxtPort_TextChanged(sender As Object, e As EventArgs) Handles TxtPort.TextChanged

        SaveSetting("RFID_Terminal", "StartUp", "TxtPort", TxtPort.Text)

    End Sub

    Private Sub CheckTCPCliect_CheckedChanged(sender As Object, e As EventArgs) Handles CheckTCPCliect.CheckedChanged

        SaveSetting("RFID_Terminal", "StartUp", "CheckTCPCliect", CheckTCPCliect.Checked)

        ' The branch depends only on the link, not on the new Checked value. A connected client is
        ' dropped; otherwise a connect is started.
        If client IsNot Nothing Then
            If client.Connected Then
                Call DoDisconnect()
                Call ConnectionStatus("Disconnected")
            Else
                ToolStripStatusLabel2.Text = "Try to connect"
                ToolStripStatusLabel2.ForeColor = Color.Yellow
                ToolStripConsole.Image = My.Resources.ledCornerOrange
                Call Connect_server()

            End If
        Else
            ToolStripStatusLabel2.Text = "Try to connect"
            ToolStripStatusLabel2.ForeColor = Color.Yellow
            ToolStripConsole.Image = My.Resources.ledCornerOrange
            Call Connect_server()
        End If


    End Sub

    Private Sub Button_Set_Reader_Click(sender As Object, e As EventArgs) Handles Button_Set_Reader.Click

        Dim SerialBuffer As String


        Dim strOldAddr As String
        Dim strNewAddr As String
        Dim strNewTimeOut As String

        Dim BytesRead As Long
        Dim Reply As String

        Dim BytesAvailable As Integer

        ' All three fields must be numeric, or the click does nothing. Each value is then
        ' formatted to two digits, so 7 becomes "07".
        If IsNumeric(TextBox_Addr.Text) = False Or IsNumeric(TextNewAddr.Text) = False Or IsNumeric(TextNewTimeout.Text) = False Then Exit Sub
        strOldAddr = Format(CInt(TextBox_Addr.Text), "00")
        strNewAddr = Format(CInt(TextNewAddr.Text), "00")
        strNewTimeOut = Format(CInt(TextNewTimeout.Text), "00")

        If MessageBox.Show("Are you sure you want to" & vbLf & "change address of the reader?",
                           "Warning!",
                           MessageBoxButtons.YesNo,
                           MessageBoxIcon.Warning) = DialogResult.Yes Then

            ' After three zero bytes and the usual header, the frame carries the old address, a
            ' command byte, the new address, the timeout, "YY" and a closing byte. For example,
            ' old 1, new 5 and timeout 20 give "01", the command byte, "05", "20", "YY".
            SerialBuffer = Chr(0) & Chr(0) & Chr(0) & Chr(1) & "U" & Chr(170)
            SerialBuffer = SerialBuffer & strOldAddr & Chr(191) & strNewAddr & strNewTimeOut & "YY" & Chr(4)

            Try
                SendSerial(SerialBuffer)

                BytesAvailable = 9

                Reply = Space(BytesAvailable)

                Dim tDelay As DateTime = Date.Now.AddMilliseconds(300)

                ' Reads for up to 300 ms. DoEvents keeps the UI painting while ReadData fills
                ' Reply.
                Do Until Date.Now >= tDelay
                    Application.DoEvents()
                    'Get data from buffer
                    FTDI_Describe = ReadData(CLng(lngHandle_terminal), Reply, Len(Reply), BytesRead)
                    If BytesRead >= 17 Then Exit Do
                Loop

                ' Success needs Check_CRC to accept the reply, the reply to start with Chr(2) and
                ' "U", and characters 5 to 7 to read "OK!".
                If Check_CRC(Reply, BytesAvailable) Then
                    If Mid(Reply, 1, 2) = Chr(2) & "U" And Mid(Reply, 5, 3) = "OK!" Then
                        ToolStripStatusLabel1.Text = "Response OK!"
                        ToolStripStatusLabel1.BackColor = Color.MediumSpringGreen
                    Else
                        ToolStripStatusLabel1.Text = "No response..."
                        ToolStripStatusLabel1.BackColor = Color.Red
                    End If
                Else
                    ToolStripStatusLabel1.Text = "No response..."
                    ToolStripStatusLabel1.BackColor = Color.Red
                End If

            Catch ex As Exception
                WriteLongMessage("Sending to Reader", ex.Message)
                ToolStripStatusLabel1.Text = "No response..."
                ToolStripStatusLabel1.BackColor = Color.Red
                ToolStripUSB.Image = My.Resources.ledCornerRed
            End Try
        End If

    End Sub

    Private Sub Button_Test_Click(sender As Object, e As EventArgs) Handles Button_Test.Click

        'Polls the reader at TextBox_Addr; any valid reply means it is there
        If IsNumeric(TextBox_Addr.Text) = False Then Exit Sub
        SendSerial(Chr(1) & "U" & Chr(170) & Format(CInt(TextBox_Addr.Text), "00") & Chr(161) & Chr(4))

        ' Received_Answer is asked for 17 characters within 300 ms. The text "No Anwer...",
        ' spelled as it stands, marks that nothing came.
        If Received_Answer(17, 300) <> "No Anwer..." Then
            ToolStripStatusLabel1.Text = "Response OK!"
            ToolStripStatusLabel1.BackColor = Color.MediumSpringGreen
        Else
            ToolStripStatusLabel1.Text = "No response..."
            ToolStripStatusLabel1.BackColor = Color.Red
        End If

    End Sub

    Private Sub ButtonReset_Click(sender As Object, e As EventArgs) Handles ButtonReset.Click

        'Close the USB converters; TimerFTDI finds and opens them anew
        CloseDevice(lngHandle_terminal)
        CloseDevice(lngHandle_InReader)
        ' With both handles set to Nothing, the next TimerFTDI tick runs BackgroundWorkerFTDI to
        ' find and reopen the devices.
        lngHandle_terminal = Nothing
        lngHandle_InReader = Nothing

        ToolStripUSB.Image = My.Resources.ledCornerRed
        InReaderLED.Image = My.Resources.ledCornerRed
        WriteLongMessage("USB Converter", "Reset")

    End Sub

    '*****************************************************************
    '*** Shows Text on line Line (1 or 2) of a reader's display
    '*****************************************************************
    Public Function SendMessageToReader(Reader As Integer, Line As Integer, Text As String) As Boolean

        Terminal_USB_Busy = True ' no reader poll cuts in before the answer
        ' Line is appended as its digits, and Text is cut to its first 16 characters, so a
        ' 20-character greeting loses its last 4. The result of TerminalAnswerOK is returned so
        ' that Timer1_Tick can keep a message pending until it gets through.
        SendSerial(Chr(1) & "U" & Chr(170) & Format(Reader, "00") & Chr(162) & Line & Strings.Left(Text, 16) & Chr(4))
        SendMessageToReader = TerminalAnswerOK(Reader)
        Terminal_USB_Busy = False

    End Function

    Private Sub CheckReader_Checked(sender As Object, e As EventArgs)

        Dim i As Integer

        ' Has no Handles clause. Whatever box changed, every reader box is saved, each under
        ' "CheckReader" plus its 0-based index, so the first is CheckReader0.
        For i = 1 To checkReader.Count
            SaveSetting("RFID_Terminal", "StartUp", "CheckReader" & CStr(i - 1), checkReader(i - 1).Checked)
        Next


    End Sub

    Private Sub CheckScanEnable_CheckedChanged(sender As Object, e As EventArgs) Handles CheckScanEnable.CheckedChanged
        SaveSetting("RFID_Terminal", "StartUp", "CheckScanEnable", CheckScanEnable.Checked)

    End Sub

    '*****************************************************************
    '*** Fulomat routines section
    '*****************************************************************

    Private Sub TimerFulomat_Tick(sender As Object, e As EventArgs) Handles TimerFulomat.Tick

        ' Starts the download only while the port is open and the option ticked. A run already in
        ' progress is never started twice.
        If SerialFuelomat.IsOpen AndAlso CheckFuelomat.Checked Then
            If Not (BackgroundWorkerFulomat.IsBusy = True) Then

                BackgroundWorkerFulomat.WorkerSupportsCancellation = True
                BackgroundWorkerFulomat.RunWorkerAsync()

            End If

        End If

    End Sub

    Private Sub WriteListFuelo(Message As String)

        If InvokeRequired Then

            ' Each line is prefixed with FmWatch's elapsed milliseconds. The worker restarts
            ' FmWatch at each step, so the number shows how long that step has run.
            Invoke(New MethodInvoker(Sub() ListBoxFuelomat.Items.Add(FmWatch.ElapsedMilliseconds.ToString & "ms / " & Message)))

        Else
            ListBoxFuelomat.Items.Add(FmWatch.ElapsedMilliseconds.ToString & "ms / " & Message)
        End If

    End Sub

    ''' <summary>
    ''' Runs a serial session in a fixed order. It sends "w" and waits for "%", logs in and waits
    ''' for "Ok;", then asks for SENDATA and waits for a STATUS00 line ending in ";". It then
    ''' fetches each record with GOOD, erases the device after a "?;" and "ERASED.;" handshake, and
    ''' sends EXIT. FueloBuffer is cleared after each reply so the next wait sees only new text.
    ''' Every wait jumps to OUTTIME if it runs too long.
    ''' </summary>
    Private Sub BackgroundWorkerFulomat_DoWork(sender As Object, e As DoWorkEventArgs) Handles BackgroundWorkerFulomat.DoWork

        Dim TimeOut As Integer = 30

        Dim i As Integer

        Dim Records As Integer = -1

        If InvokeRequired Then
            Invoke(New MethodInvoker(Sub() ListBoxFuelomat.Items.Clear()))
        Else
            ListBoxFuelomat.Items.Clear()
        End If

        Try

            FmWatch.Reset()
            FmWatch.Start()

            WriteListFuelo("Start Request...")

            'Send "w" to request "%"
            SerialFuelomat.Write("w")

            ' FueloBuffer is fed by SerialFuelomat_DataReceived. The loop also calls that handler
            ' itself whenever BytesToRead is positive.
            Do Until FueloBuffer.Contains("%")
                Application.DoEvents()
                If SerialFuelomat.BytesToRead > 0 Then SerialFuelomat_DataReceived(SerialFuelomat, Nothing)
                ' Elapsed.Seconds is only the seconds part of the elapsed time. With TimeOut at
                ' 30, the loop gives up once that part reaches 31.
                If FmWatch.Elapsed.Seconds > TimeOut Then GoTo OUTTIME
            Loop

            WriteListFuelo("Starts Ok!")

            FueloBuffer = ""

            Threading.Thread.Sleep(100)

            FmWatch.Restart()

            WriteListFuelo("Send Login...")

            'Send Login and wait for message
            SerialFuelomat.Write("LOGIN 1234 4026" & vbCr)

            Do Until FueloBuffer.Contains("Ok;")
                Application.DoEvents()
                If SerialFuelomat.BytesToRead > 0 Then SerialFuelomat_DataReceived(SerialFuelomat, Nothing)
                If FmWatch.Elapsed.Seconds > TimeOut Then GoTo OUTTIME
            Loop

            WriteListFuelo("Login Ok!")

            FueloBuffer = ""

            Threading.Thread.Sleep(100)

            FmWatch.Restart()

            WriteListFuelo("Ask for SENDATA...")

            'Send SENDATA and wait for message
            SerialFuelomat.Write("SENDATA" & vbCr)

            Do Until FueloBuffer.StartsWith("STATUS00") AndAlso FueloBuffer.EndsWith(";")
                Application.DoEvents()
                If SerialFuelomat.BytesToRead > 0 Then SerialFuelomat_DataReceived(SerialFuelomat, Nothing)
                If FmWatch.Elapsed.Seconds > TimeOut Then GoTo OUTTIME
            Loop

            ' The record count is the four characters at 0-based offset 30 of the status line. Val
            ' reads the leading digits, so "0003" gives 3.
            Records = CInt(Val(FueloBuffer.Substring(30, 4)))

            WriteListFuelo("Status Ok! - " & Records.ToString & " Records")

            FueloBuffer = ""

            Threading.Thread.Sleep(100)

            ' A count of 1 is treated as "no records": the session ends with EXIT and nothing is
            ' erased. Any other count loops that many times.
            If Records = 1 Then

                'No records found
                SerialFuelomat.Write("EXIT" & vbCr)
                WriteListFuelo("No records found")
                Exit Sub
            Else

                'Records found
                'Ask for Data and wait for answer

                For i = 1 To Records

                    FmWatch.Restart()

                    WriteListFuelo("Ask for record " & i.ToString)

                    SerialFuelomat.Write("GOOD" & vbCr)
                    ' A record is complete once at least 75 characters have arrived and the text
                    ' ends with ";". "DATA.END;" jumps straight to the erase step.
                    Do Until FueloBuffer.Length >= 75 AndAlso FueloBuffer.EndsWith(";")

                        Application.DoEvents()
                        If SerialFuelomat.BytesToRead > 0 Then SerialFuelomat_DataReceived(SerialFuelomat, Nothing)

                        If FmWatch.Elapsed.Seconds > TimeOut Then GoTo OUTTIME

                        If FueloBuffer.Contains("DATA.END;") Then

                            WriteListFuelo("DATA.END; Found")
                            GoTo FINISH

                        End If

                    Loop

                    ' Fixed offsets are used: the 10 characters at offset 8, trimmed and prefixed
                    ' with "FMT", form the ID, and the two characters at offset 46 form the pump
                    ' number. For example, "  1234    " becomes "FMT1234".
                    RFID_terminal.fuelomat.FulomatID = Trim(FueloBuffer.Substring(8, 10))
                    RFID_terminal.fuelomat.FulomatID = "FMT" & RFID_terminal.fuelomat.FulomatID
                    RFID_terminal.fuelomat.FulomatPump = CInt(FueloBuffer.Substring(46, 2))

                    If InvokeRequired Then
                        ' The console message is sent from the UI thread. The pump number stands
                        ' in as the reader number in the <key> message.
                        Invoke(New MethodInvoker(Sub() Send_Key_to_Console(RFID_terminal.fuelomat.FulomatID, RFID_terminal.fuelomat.FulomatPump)))
                    Else
                        Send_Key_to_Console(RFID_terminal.fuelomat.FulomatID, RFID_terminal.fuelomat.FulomatPump)
                    End If

                    WriteListFuelo("Record " & i.ToString & " readed!")

                    FueloBuffer = ""

                    Threading.Thread.Sleep(100)

                Next

' Reached after the last record or on "DATA.END;". The erase must pass both confirmations before
' EXIT is sent.
FINISH:

                FmWatch.Restart()

                WriteListFuelo("Ask For Erase...")

                'Send Erase command and wait for response
                SerialFuelomat.Write("ERaSe" & vbCr)

                Do Until FueloBuffer.Contains("?;")
                    Application.DoEvents()
                    If SerialFuelomat.BytesToRead > 0 Then SerialFuelomat_DataReceived(SerialFuelomat, Nothing)
                    If FmWatch.Elapsed.Seconds > TimeOut Then GoTo OUTTIME
                Loop

                WriteListFuelo("System Replay ?;")

                FueloBuffer = ""

                Threading.Thread.Sleep(100)

                FmWatch.Restart()

                WriteListFuelo("Send YES...")

                'Send "YES" and wait for response
                SerialFuelomat.Write("YES" & vbCr)

                Do Until FueloBuffer.Contains("ERASED.;")
                    Application.DoEvents()
                    If SerialFuelomat.BytesToRead > 0 Then SerialFuelomat_DataReceived(SerialFuelomat, Nothing)
                    If FmWatch.Elapsed.Seconds > TimeOut Then GoTo OUTTIME
                Loop

                WriteListFuelo("System Replay ERASED!")

                FueloBuffer = ""

                Threading.Thread.Sleep(100)

                SerialFuelomat.Write("EXIT" & vbCr)

                Threading.Thread.Sleep(1500)

            End If

        Catch ex As Exception
            WriteLongMessage("Fulomat", ex.ToString)
            FuelomatBusy = False
        End Try

        Exit Sub

' A wait that times out ends here. EXIT closes the session, a notice is shown for one second and
' the list is cleared. The next TimerFulomat tick starts over from "w".
OUTTIME:

        SerialFuelomat.Write("EXIT" & vbCr)

        If InvokeRequired Then
            Invoke(New MethodInvoker(Sub() ListBoxFuelomat.Items.Add("Time Out Communication...")))
        Else
            ListBoxFuelomat.Items.Add("Time Out Communication...")
        End If

        Threading.Thread.Sleep(1000)

        If InvokeRequired Then Invoke(New MethodInvoker(Sub() ListBoxFuelomat.Items.Clear())) Else ListBoxFuelomat.Items.Clear()
        Exit Sub

    End Sub

    ''' <summary>
    ''' Wakes the device through the USB handle rather than the serial port. It purges the receive
    ''' buffer, sends "w" and reads two characters at a time for up to 60 s. It returns True as soon
    ''' as a read of exactly 2 bytes holds "w%".
    ''' </summary>
    Public Function FMFirstReply() As Boolean

        Dim BytesRead As Long
        Dim FTStatus As String = Nothing

        'Ensure that any other thread send anything
        'Initialize Fuelomat interface
        FuelomatBusy = True

        ' Purging first keeps stale bytes from being read as the reply.
        Call ClearBuffer(CLng(lngHandle_Fulomat), EnumPurgeRxTx.FT_PURGE_RX)

        Call SendData(CLng(lngHandle_Fulomat), "w")

        Dim SerialBuffer As String = Space(2)

        System.Threading.Thread.Sleep(100)

        FmWatch.Start()

        Dim tDelay As DateTime = Date.Now.AddSeconds(60)

        Do Until Date.Now >= tDelay

            Application.DoEvents()

            FTStatus = ReadData(CLng(lngHandle_Fulomat), SerialBuffer, Len(SerialBuffer), BytesRead)

            If FTStatus = "FT_OK" Then

                If BytesRead = 2 Then

                    If SerialBuffer = "w%" Then
                        FMFirstReply = True
                        Exit Function
                    End If

                End If

            End If

        Loop

        ' Only a wait that ran the full 60 s reaches this point. The elapsed time then goes to the
        ' status bar.
        FmWatch.Stop()

        If InvokeRequired Then
            Invoke(New MethodInvoker(Sub() ToolStripStatusLabel1.Text = "Fuelomat Replay " & FmWatch.ElapsedMilliseconds.ToString & "S: " & FmWatch.ElapsedMilliseconds.ToString & "ms"))
        Else
            'Write time to the status bar of the main screen
            ToolStripStatusLabel1.Text = "Fuelomat Replay " & FmWatch.ElapsedMilliseconds.ToString & "S: " & FmWatch.ElapsedMilliseconds.ToString & "ms"
        End If

        If FTStatus = "FT_OK" Then

            If BytesRead = 2 Then

                If SerialBuffer = "w%" Then
                    FMFirstReply = True
                    Exit Function
                End If

            End If

        End If

        FMFirstReply = False

    End Function

    ''' <summary>
    ''' Sleeps 200 ms to let data gather, then reads up to Bytes characters in a single ReadData
    ''' call. It returns the buffer when the status is "FT_OK", and otherwise returns the status
    ''' text itself. The read time is shown in the status bar.
    ''' </summary>
    Public Function FMSerialGet(ByRef Bytes As Integer) As String

        Dim FmReceive As New Stopwatch
        Dim BytesRead As Long
        Dim FTStatus As String = Nothing

        Dim SerialBuffer As String = Space(Bytes)

        ' Wait for buffer to self fill
        System.Threading.Thread.Sleep(200)

        FmReceive.Start()

        ' Read the first batch of data
        FTStatus = ReadData(CLng(lngHandle_Fulomat), SerialBuffer, Len(SerialBuffer), BytesRead)

        FmReceive.Stop()

        If InvokeRequired Then
            Invoke(New MethodInvoker(Sub() ToolStripStatusLabel1.Text = "FmReceive " & FmReceive.ElapsedMilliseconds.ToString & "ms"))
        Else
            'Write time to the status bar of the main screen
            ToolStripStatusLabel1.Text = "FmReceive " & FmReceive.ElapsedMilliseconds.ToString & "ms"
        End If

        If FTStatus = "FT_OK" Then
            FMSerialGet = SerialBuffer
        Else
            FMSerialGet = FTStatus
        End If

    End Function

    Private Sub Timer1_Tick(sender As Object, e As EventArgs) Handles Timer1.Tick

        ' Starts BackgroundWorker1 when a source has something to read. That is the reader bus
        ' when scanning is on and no transfer holds it, otherwise the desk reader, otherwise the
        ' fuel USB handle. The worker itself decides which sources to read.
        If CheckScanEnable.Checked And lngHandle_terminal <> Nothing And Terminal_USB_Busy = False Then

            If BackgroundWorker1.IsBusy = False Then

                BackgroundWorker1.WorkerSupportsCancellation = True
                BackgroundWorker1.RunWorkerAsync()

            End If

        ElseIf lngHandle_InReader <> Nothing Then

            If BackgroundWorker1.IsBusy = False Then

                BackgroundWorker1.WorkerSupportsCancellation = True
                BackgroundWorker1.RunWorkerAsync()

            End If

        ElseIf lngHandle_Fulomat <> Nothing Then

            ' Listen to Fulomat buffer
            If BackgroundWorker1.IsBusy = False Then

                BackgroundWorker1.WorkerSupportsCancellation = True
                BackgroundWorker1.RunWorkerAsync()

            End If
        End If

        ' With attendance on, this drives reader 1's display. A pending employee greeting is shown
        ' first, and the main message is restored once the greeting has been up long enough.
        If CheckAttendance.Checked Then

            If EmplMessageTimeout.IsRunning Then
                ' Compares the seconds part of the elapsed time with message_timeout.
                ' EmplMessageTimeout stops only when the main message was actually shown, so a
                ' failed send is retried on the next tick.
                If EmplMessageTimeout.Elapsed.Seconds > message_timeout Then
                    If SendMessageToReader(1, 1, EmplMainMessage.LCDLine1) Then
                        EmplMainMessage.Enable = False
                        EmplMessageTimeout.Stop()
                    End If
                End If

            Else
                If EmplMainMessage.Enable And Not Terminal_USB_Busy Then
                    If EmplMainMessage.LCDLine1 IsNot Nothing Then
                        If SendMessageToReader(1, 1, EmplMainMessage.LCDLine1) Then
                            EmplMainMessage.Enable = False
                        End If
                    End If
                    If EmplMainMessage.LCDLine2 IsNot Nothing Then SendMessageToReader(1, 2, EmplMainMessage.LCDLine2)

                Else
                    If Not Terminal_USB_Busy Then
                        ' Greetings set by EmployeeCard go to each employee's last reader. A
                        ' successful send clears the flag and restarts EmplMessageTimeout, so the
                        ' main message returns later.
                        For Each Emlp In emploees
                            If Emlp.LCDmessage Then
                                If SendMessageToReader(Emlp.LastReader, 1, Emlp.LCDLine1) Then
                                    Emlp.LCDmessage = False
                                    EmplMessageTimeout.Reset()
                                    EmplMessageTimeout.Start()
                                End If
                            End If
                        Next
                    End If
                End If
            End If
        End If


    End Sub

    '*****************************************************************
    '*** Reader scanning: cards and keys to the console
    '*****************************************************************

    Private Sub BackgroundWorker1_DoWork(sender As Object, e As DoWorkEventArgs) Handles BackgroundWorker1.DoWork

        'Each result holds the reader, the card or key, and whether it is a card
        Dim found As New List(Of Tuple(Of Integer, String, Boolean))

        ' Readers are numbered 1 to checkReader.Count. With CheckMultiReader only the ticked
        ' readers are polled; without it only reader 1 is.
        If CheckScanEnable.Checked AndAlso lngHandle_terminal <> Nothing Then
            For reader = 1 To checkReader.Count
                If (CheckMultiReader.Checked AndAlso checkReader(reader - 1).Checked) OrElse (Not CheckMultiReader.Checked AndAlso reader = 1) Then

                    Dim answer As String = Nothing
                    Dim ReaderNr As Integer = reader
                    ' PollReader runs on the UI thread through Invoke, so it never overlaps
                    ' ServerMessage's use of the bus. ReaderNr copies the loop variable for the
                    ' lambda.
                    Invoke(New WriteTextSafe(Sub() answer = PollReader(ReaderNr)))

                    ' Character 5 of the answer gives its kind. "C" is a card, with its
                    ' 10-character ID starting at character 6; "K" is a key code.
                    If Mid(answer, 5, 1) = "C" Then
                        'A card kept on the reader is sent once
                        Dim card As String = Mid(answer, 6, 10)
                        ' Every poll refreshes LastRFIDTime. Polls at 0 s, 1 s and 2 s that all
                        ' see the same card add it only once. A different card, or the same one
                        ' more than 3 s after it was last seen, is added again.
                        If Got_RFID(reader - 1) <> card OrElse Now.Subtract(LastRFIDTime(reader - 1)).TotalSeconds > 3 Then
                            found.Add(Tuple.Create(reader, card, True))
                        End If
                        Got_RFID(reader - 1) = card
                        LastRFIDTime(reader - 1) = Now
                    ElseIf Mid(answer, 5, 1) = "K" Then
                        ' The numeric key code goes through ConvertPressedKey, and a result of
                        ' Nothing means there is no key to send.
                        Dim pressed As String = ConvertPressedKey(CInt(Val(Mid(answer, 6, 10))))
                        If pressed IsNot Nothing Then found.Add(Tuple.Create(reader, pressed, False))
                    End If

                End If
            Next
        End If

        'Desk reader: ten characters and CR LF for each card
        If lngHandle_InReader <> Nothing Then
            Dim line As String = Space(12)
            Dim received As Long
            ReadData(CLng(lngHandle_InReader), line, Len(line), received)
            ' Only a full 12-byte read counts. Its first 10 characters are the card, reported as
            ' reader 1.
            If received = 12 Then found.Add(Tuple.Create(1, Strings.Left(line, 10), True))
        End If

        ' Listen to Fulomat buffer
        If lngHandle_Fulomat <> Nothing Then
            Dim waiting As Integer
            ' Bytes waiting on the fuel USB handle are read in one go and appended to FueloBuffer.
            If FT_GetQueueStatus(lngHandle_Fulomat, waiting) = 0 AndAlso waiting > 0 Then FueloBuffer &= FMSerialGet(waiting)
        End If

        ' The results travel back through e.Result, so RunWorkerCompleted can handle them on the
        ' UI thread.
        e.Result = found

    End Sub

    'Runs on the UI thread; no relays are cleared while the reader answers
    Private Function PollReader(Reader As Integer) As String

        ' Returns Nothing without sending when another transfer holds the bus.
        ' TimerStopwatchReader is paused for the exchange, and the answer must be 17 characters
        ' within 100 ms.
        If Terminal_USB_Busy Then Return Nothing
        Terminal_USB_Busy = True
        TimerStopwatchReader.Stop()

        SendSerial(Chr(1) & "U" & Chr(170) & Format(Reader, "00") & Chr(161) & Chr(4))
        PollReader = Received_Answer(17, 100)

        TimerStopwatchReader.Start()
        Terminal_USB_Busy = False

    End Function

    Private Sub BackgroundWorker1_RunWorkerCompleted(sender As Object, e As RunWorkerCompletedEventArgs) Handles BackgroundWorker1.RunWorkerCompleted

        ' When DoWork threw, reading e.Result would throw TargetInvocationException, so the
        ' handler leaves first.
        If e.Error IsNot Nothing Then
            WriteLongMessage("Reader", e.Error.Message)
            Exit Sub
        End If

        For Each found As Tuple(Of Integer, String, Boolean) In e.Result
            WriteLongMessage("Reader " & found.Item1, found.Item2)

            ' With attendance on, a card that belongs to an employee goes to EmployeeCard. Keys
            ' and unknown cards go to the console as <key> messages.
            If CheckAttendance.Checked AndAlso found.Item3 AndAlso emploees.Exists(Function(x) x.em_rfid = found.Item2) Then
                EmployeeCard(found.Item2, found.Item1)
            Else
                If CheckAttendance.Checked AndAlso found.Item3 Then WriteLongMessage("Attendance", "No employee has card " & found.Item2)
                Send_Key_to_Console(found.Item2, found.Item1)
            End If
        Next

    End Sub

    Public Sub Send_Key_to_Console(Key As String, Reader As Integer)

        ' For example, key "1234" from reader 2 gives
        ' <key><reader>2</reader><value>1234</value></key>. Send_TCP_Message adds "|" in normal
        ' mode.
        Dim Msg As String = "<key><reader>" & Reader & "</reader><value>" & Key & "</value></key>"
        Send_TCP_Message(Msg)
        WriteLongMessage("Console Server", "Sent " & Msg)

    End Sub

    '*****************************************************************
    '*** Attendance: an employee's card checks in, or out the next time
    '*****************************************************************
    Private Sub EmployeeCard(Card As String, Reader As Integer)

        ' The caller first checks that an employee has this card, so Find returns someone. Each
        ' scan flips working, so the scans alternate in, out, in.
        Dim Emlp As emploee = emploees.Find(Function(x) x.em_rfid = Card)

        Emlp.working = Not Emlp.working
        If Emlp.working Then
            Emlp.in_time = Now
            Emlp.LCDLine1 = "Hello " & Emlp.first_name
        Else
            Emlp.out_time = Now
            Emlp.LCDLine1 = "Bye " & Emlp.first_name
        End If

        'The greeting goes to the reader's display through Timer1_Tick
        Emlp.LastReader = Reader
        Emlp.LCDmessage = True
        WriteLongMessage("Attendance", Emlp.first_name & " " & Emlp.last_name & If(Emlp.working, " in", " out"))

        ' After the live list is refreshed, an arrival is reported to WebService as "live_working"
        ' and a departure as "add_attendance", each with the card.
        DoLiveWorkList()
        If Emlp.working Then
            WebService.GetConnection("live_working", Card)
        Else
            WebService.GetConnection("add_attendance", Card)
        End If

    End Sub

    Private Sub BackgroundWorker1_Disposed(sender As Object, e As EventArgs) Handles BackgroundWorker1.Disposed

    End Sub
End Class
