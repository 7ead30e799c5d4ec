Imports System.Net.Sockets
Imports System.Threading
Imports MySql.Data.MySqlClient
Imports System.IO.Ports.SerialPort
Imports System.Timers
Imports System.Runtime.InteropServices
Imports System.IO.Ports
Imports System.IO
Imports System.Xml.Serialization

Imports System.Net.Mail

Imports RFID_terminal.Publics


Partial Public Class FrmMain
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Runs off the UI thread and does one of three jobs chosen by BackgroundWorker2_type, which
    ''' the caller must set just before RunWorkerAsync. "connect_server" opens the TCP link and
    ''' sends a hello, "Ping" sends a timestamped ping, and "Check_Point" tears down a link the
    ''' socket reports as closed. Any other value does nothing.
    ''' </summary>
    Private Sub BackgroundWorker2_DoWork(ByVal sender As System.Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles BackgroundWorker2.DoWork
        Dim Xping As String = Nothing

        If BackgroundWorker2_type = "connect_server" Then

            ' With CheckPointCheck set, the hello is a ClassXML.Connection serialised to XML.
            ' Otherwise it is a hand-built <connect> element that carries a <password> child only
            ' while CheckPassword is ticked.
            If CheckPointCheck.Checked = True Then
                Dim CheckConnect As New ClassXML.Connection ' v2.0.2.4

                CheckConnect.application = "RFID Termilal"
                CheckConnect.Password_enable = CheckPassword.Checked
                CheckConnect.Password = TextPassword.Text

                ' An empty prefix and namespace pair stops XmlSerializer from adding the xsi and
                ' xsd namespace declarations to the root element.
                Dim EmptyNamespaces As New XmlSerializerNamespaces()
                EmptyNamespaces.Add("", "")

                Dim xs As New XmlSerializer(CheckConnect.GetType())
                Dim writer As New StringWriter()

                xs.Serialize(writer, CheckConnect, EmptyNamespaces)
                Xping = writer.ToString()
            Else
                Xping = "<connect>" ' v2.0.3.5
                If CheckPassword.Checked Then ' incrementet on v2.0.2.7
                    Xping &= "<password>" & TextPassword.Text & "</password>" ' v2.0.2.7
                End If ' incrementet on v2.0.2.7
                Xping += "<application>RFID Termilal</application></connect>"  ' v2.0.2.4
            End If

            Try
                ' The port text goes through CInt, so a non-numeric port throws here. The Catch
                ' then marks the link down, and RunWorkerCompleted shows it as offline.
                client = New TcpClient(txtIP.Text, CInt(TxtPort.Text))
                client.ReceiveBufferSize = 1000
                ' Reading starts before the hello is sent, so the server's reply is caught by
                ' DoRead. DoRead re-arms the read for every later chunk, and it shares readBuffer
                ' and BYTES_TO_READ with this call.
                client.GetStream.BeginRead(readBuffer, 0, BYTES_TO_READ, New AsyncCallback(AddressOf DoRead), client)

                If CheckPointCheck.Checked = True Then
                    ' Keep-alive is set only in CheckPointCheck mode. That mode has no ping
                    ' exchange, because the Ping branch and TimerOnline_Tick both skip it.
                    client.Client.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.KeepAlive, True)
                End If

                If client.Connected Then Send_TCP_Message(Xping)

                ' This point is reached only when the TcpClient constructor connected.
                ' RunWorkerCompleted reads this flag to choose the online or offline look.
                Remote_server_connected = True

            Catch ex As Exception
                Remote_server_connected = False
                WriteLongMessage("Connecting to server", "Error: " & ex.Message)
            End Try

        ElseIf BackgroundWorker2_type = "Ping" And CheckPointCheck.Checked = False Then

            ' Format "ss" gives the two-digit second, so a ping at 12:00:07 sends "ping 07".
            ' Send_TCP_Message adds the "|" terminator, and the server's echo, which starts with
            ' "ping", sets Auto_Ping in ServerMessage.
            Xping = "ping " & Format(Now(), "ss")
            Send_TCP_Message(Xping)

        ElseIf BackgroundWorker2_type = "Check_Point" Then

            ' Only a socket that the framework already reports as closed is torn down.
            ' ConnectionStatus marshals itself to the UI thread.
            If Not client.Connected() Then
                ConnectionStatus("Disconnected")
                DoDisconnect()
            End If

        End If

    End Sub

    ''' <summary>
    ''' Runs on the UI thread after DoWork ends, so controls are changed directly. Only the connect
    ''' job has an effect; the Ping branch is empty.
    ''' </summary>
    Private Sub BackgroundWorker2_RunWorkerCompleted(ByVal sender As System.Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles BackgroundWorker2.RunWorkerCompleted
        If BackgroundWorker2_type = "connect_server" Then

            If Remote_server_connected Then
                btnsend.Enabled = True
                btnconnect.Enabled = False
                btndisconnect.Enabled = True
                btndisconnect.Visible = True
                txtIP.Enabled = False
                TxtPort.Enabled = False

                WriteLongMessage("Console Server", "Conected with server!")
                ' LostConnectionLog makes the "Lost connection" line appear once per outage. It is
                ' cleared on each successful connect and set when the first loss is logged.
                LostConnectionLog = False

                ToolStripStatusLabel2.Text = "Conected with server!"
                ToolStripStatusLabel2.ForeColor = Color.Green
                ToolStripConsole.Image = My.Resources.ledCornerGreen


                TerminalForm.PictureBoxOn.Image = (My.Resources.green_light)
                TerminalForm.LabelState.Text = "Online"

                ' Auto_Ping True with a count of 0 gives TimerOnline_Tick a fresh start. Five
                ' ticks without a ping echo must then pass before it reconnects.
                Auto_Ping = True
                Auto_Ping_Count = 0

            Else
                ToolStripStatusLabel2.Text = "Server not response..."
                ToolStripStatusLabel2.ForeColor = Color.Red
                ToolStripConsole.Image = My.Resources.ledCornerRed

                TerminalForm.PictureBoxOn.Image = (My.Resources.red_light)
                TerminalForm.LabelState.Text = "Offline"

                If LostConnectionLog = False Then
                    WriteLongMessage("Console Server", "Lost connection with server")
                    LostConnectionLog = True
                End If

            End If

        ElseIf BackgroundWorker2_type = "Ping" Then

        End If
    End Sub

    ''' <summary>
    ''' SaveSetting stores the value under RFID_Terminal/StartUp on every change, so it is restored
    ''' at the next start. The password box can be edited only while the option is ticked.
    ''' </summary>
    Private Sub CheckPassword_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CheckPassword.CheckedChanged
        SaveSetting("RFID_Terminal", "StartUp", "CheckPassword", CheckPassword.Checked)
        If CheckPassword.Checked = False Then
            TextPassword.Enabled = False
        Else
            TextPassword.Enabled = True
        End If
    End Sub

    Private Sub TextPassword_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TextPassword.TextChanged
        SaveSetting("RFID_Terminal", "StartUp", "TextPassword", TextPassword.Text)
    End Sub


    Private Sub txtMain_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs)

    End Sub

    Private Sub ButClearList_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButClearList.Click
        ListBox1.Items.Clear()
    End Sub

    ''' <summary>
    ''' Acts only while CheckTCPCliect is ticked. In ping mode, each tick that sees Auto_Ping still
    ''' False adds one to Auto_Ping_Count; on the fifth such tick the link is marked down and a
    ''' reconnect is started. With no client at all it connects at once. In CheckPointCheck mode it
    ''' reconnects as soon as the socket reports closed. Afterwards it sends the next ping.
    ''' </summary>
    Private Sub TimerOnline_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TimerOnline.Tick    ' v2.0.3.2

        If CheckTCPCliect.Checked Then

            If Auto_Ping = False And CheckPointCheck.Checked = False Then

                Auto_Ping_Count += 1

                If Auto_Ping_Count >= 5 Then

                    Auto_Ping_Count = 0

                    ConnectionStatus("Disconnected")

                    ' A connect is skipped while the address or port is blank or the port is not
                    ' numeric, because the worker would hand these to TcpClient.
                    If (txtIP.Text = "" Or TxtPort.Text = "" Or IsNumeric(TxtPort.Text) = False) Then Exit Sub
                    Connect_server()
                End If

            ElseIf client Is Nothing Then

                If (txtIP.Text = "" Or TxtPort.Text = "" Or IsNumeric(TxtPort.Text) = False) Then Exit Sub
                Connect_server()

            ElseIf CheckPointCheck.Checked And client.Connected = False Then

                ConnectionStatus("Disconnected")

                If (txtIP.Text = "" Or TxtPort.Text = "" Or IsNumeric(TxtPort.Text) = False) Then Exit Sub
                Connect_server()

            End If

            If Not client Is Nothing Then

                ' Auto_Ping is cleared just before each ping, and ServerMessage sets it again when
                ' the echo arrives. A later tick that still sees it False therefore knows the last
                ' ping went unanswered. If no ping can be sent and the socket is closed, the link
                ' is dropped instead.
                If BackgroundWorker2.IsBusy <> True And CheckPointCheck.Checked = False Then
                    Auto_Ping = False
                    BackgroundWorker2_type = "Ping"
                    BackgroundWorker2.WorkerSupportsCancellation = True
                    BackgroundWorker2.RunWorkerAsync()
                ElseIf client.Connected = False Then
                    DoDisconnect()
                    ConnectionStatus("Disconnected")
                End If

            End If

        End If


    End Sub


    ''' <summary>
    ''' Can be called from socket, worker and UI threads. Off the UI thread it re-invokes itself
    ''' through the WriteText delegate, so all control changes happen on the UI thread. Only the
    ''' texts "Connected" and "Disconnected" have any effect.
    ''' </summary>
    Private Sub ConnectionStatus(ByVal Message As String)

        If Me.InvokeRequired Then
            Me.Invoke(New WriteText(AddressOf ConnectionStatus), Message)
        Else

            If Message = "Connected" Then
                Remote_server_connected = True
                btndisconnect.Visible = True
                btnconnect.Height = 36
                btnconnect.Top = 9
                txtIP.Enabled = False
                TxtPort.Enabled = False

                WriteLongMessage("Console Server", "Conected with server!")
                LostConnectionLog = False

            ElseIf Message = "Disconnected" Then
                ' Hiding the disconnect button and enabling connect lets the user retry by hand.
                ' The address fields are unlocked so they can be edited while offline.
                btndisconnect.Visible = False
                btnconnect.Enabled = True
                Remote_server_connected = False
                ToolStripConsole.Image = My.Resources.ledCornerRed

                TerminalForm.PictureBoxOn.Image = (My.Resources.red_light)
                TerminalForm.LabelState.Text = "Offline"

                ToolStripStatusLabel2.Text = "Server Disconnected..."

                If LostConnectionLog = False Then
                    WriteLongMessage("Console Server", "Lost connection with server")
                    LostConnectionLog = True
                End If

                ToolStripStatusLabel2.ForeColor = Color.Red

                txtIP.Enabled = True
                TxtPort.Enabled = True

            End If
        End If
    End Sub

    '*****************************************************************
    '*** Console server link
    '*****************************************************************

    Private Sub Connect_server()

        ' A connect that is already running is left to finish, because RunWorkerAsync on a busy
        ' BackgroundWorker throws InvalidOperationException.
        If BackgroundWorker2.IsBusy Then Exit Sub
        DoDisconnect() ' a link given up is closed before the new one
        ' The job type must be set before RunWorkerAsync, since both DoWork and RunWorkerCompleted
        ' branch on it.
        BackgroundWorker2_type = "connect_server"
        BackgroundWorker2.WorkerSupportsCancellation = True
        BackgroundWorker2.RunWorkerAsync()

    End Sub

    ''' <summary>
    ''' Closing the client ends its pending BeginRead, so DoRead receives zero bytes or an
    ''' exception. Because client is then Nothing, DoRead's "Link Is client" test fails for the old
    ''' link, and it reports no second disconnect.
    ''' </summary>
    Private Sub DoDisconnect()

        If client IsNot Nothing Then client.Close()
        client = Nothing

    End Sub

    ''' <summary>
    ''' Shows the orange "Try to connect" state first. BackgroundWorker2_RunWorkerCompleted later
    ''' turns it green or red.
    ''' </summary>
    Private Sub btnconnect_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnconnect.Click
        ToolStripStatusLabel2.Text = "Try to connect"
        ToolStripStatusLabel2.ForeColor = Color.Yellow
        ToolStripConsole.Image = My.Resources.ledCornerOrange
        Connect_server()
    End Sub

    Private Sub btndisconnect_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btndisconnect.Click
        DoDisconnect()
        ' The link is closed before the status change. The DoRead callback of the closed link then
        ' finds client is Nothing and stays silent.
        ConnectionStatus("Disconnected")
    End Sub

    ' Runs on a socket thread: each message of the console ends with "|"
    Private Sub DoRead(ByVal ar As IAsyncResult)

        ' AsyncState is the TcpClient that was passed to BeginRead. Each callback therefore knows
        ' which link it serves, even after Connect_server has replaced client.
        Dim Link As TcpClient = ar.AsyncState
        Dim totalRead As Integer

        Try
            ' EndRead returns zero when the peer closed the stream. An exception, for example
            ' after DoDisconnect closed the socket, is treated the same way.
            totalRead = Link.GetStream.EndRead(ar)
        Catch ex As Exception
            totalRead = 0
        End Try

        If totalRead = 0 Then
            ' A link closed after a newer one was made says nothing of the newer one
            If Link Is client Then ConnectionStatus("Disconnected")
            Exit Sub
        End If

        ' Text is appended to PacketServer because one read may hold part of a message or several
        ' messages. readBuffer is reused by the next BeginRead, so it is decoded now.
        PacketServer &= System.Text.Encoding.UTF8.GetString(readBuffer, 0, totalRead)

        ' Each piece up to a "|" is cut off and handled, and the remainder waits for the next
        ' read. For example, "ping 07|<out" yields "ping 07" and leaves "<out" in PacketServer.
        Do While PacketServer.Contains("|")
            Dim Message As String = PacketServer.Substring(0, PacketServer.IndexOf("|"))
            PacketServer = PacketServer.Substring(Message.Length + 1)
            ' The bus is left to a reader poll that is under way
            Do While Terminal_USB_Busy
                Thread.Sleep(10)
            Loop
            ' Invoke blocks until ServerMessage returns on the UI thread. Messages are therefore
            ' handled one at a time and in arrival order.
            Me.Invoke(New WriteText(AddressOf ServerMessage), Message)
        Loop

        Try
            ' The next read is armed on the same link. If that fails because the stream is closed,
            ' a disconnect is reported only when this link is still the current client.
            Link.GetStream.BeginRead(readBuffer, 0, BYTES_TO_READ, New AsyncCallback(AddressOf DoRead), Link)
        Catch ex As Exception
            If Link Is client Then ConnectionStatus("Disconnected")
        End Try

    End Sub

    ''' <summary>
    ''' Runs on the UI thread and tells messages apart by content. A ping echo marks the link alive,
    ''' an &lt;output&gt; element sets one reader's relays and green LED, and a &lt;prices&gt;
    ''' element updates Tanks and pushes prices out. Other messages are ignored, and any parse or
    ''' send error is logged.
    ''' </summary>
    Private Sub ServerMessage(ByVal Message As String)

        Try
            If Message.StartsWith("ping") Then

                ' Setting Auto_Ping tells TimerOnline_Tick that the last ping was answered.
                Received_Ping = Message
                Auto_Ping = True

            ElseIf Message.Contains("<output>") Then

                Dim Output = XElement.Parse(Message.Trim)
                ' Reader is 1-based. It addresses the serial frame directly and indexes
                ' ReaderTimeOuts as Reader - 1.
                Dim Reader As Integer = CInt(Output.Element("reader").Value)
                Dim State(4) As String
                Dim OutByte As Integer = 0

                ' bit 0-3 relay 1-4, bit 4 green LED
                For n = 0 To 4
                    ' State(0) to State(3) come from relay1 to relay4, and State(4) comes from
                    ' green. A missing element makes Element return Nothing, so .Value throws and
                    ' the Catch logs it.
                    State(n) = Output.Element(If(n = 4, "green", "relay" & (n + 1))).Value
                    ' Bits 0 to 3 hold the relays and bit 4 the LED. For example, relay1 and green
                    ' on with the rest off gives OutByte = 1 + 16 = 17.
                    If State(n) = "on" Then OutByte = OutByte Or (1 << n)
                Next

                ' The busy flag keeps PollReader and DoRead's wait loop off the bus until
                ' TerminalAnswerOK has read this frame's answer.
                Terminal_USB_Busy = True
                ' The frame holds the three header bytes, the reader number formatted to two
                ' digits (reader 3 gives "03"), a command byte, OutByte as a single character and
                ' a closing byte.
                SendSerial(Chr(1) & "U" & Chr(170) & Format(Reader, "00") & Chr(165) & Chr(OutByte) & Chr(4))
                If Not TerminalAnswerOK(Reader) Then WriteLongMessage("Sending to Reader", "Error while sending Output Status to Reader " & Reader)
                Terminal_USB_Busy = False

                ' The panel LEDs are redrawn only when this reader is the one chosen in
                ' ComboLEDOut.
                CheckOutMonitor(Reader, State(4), State(0), State(1), State(2), State(3))
                ' The message's timeout is stored at index Reader - 1, and ReaderStopwatch0
                ' restarts with every output message, whichever reader it names.
                ReaderTimeOuts(Reader - 1) = CInt(Output.Element("timeout").Value)
                ReaderStopwatch0.Restart()

            ElseIf Message.Contains("<prices>") Then

                ' The first four characters of each child element's name are dropped, and the rest
                ' is parsed as the tank index, with the element text as the value. An element
                ' named tank2 therefore sets Tanks(2).
                For Each TankPrice In XElement.Parse(Message.Trim).Elements()
                    Tanks(CInt(TankPrice.Name.LocalName.Substring(4))) = TankPrice.Value
                Next

                Terminal_USB_Busy = True
                ' GetPrices runs with the busy flag set, so reader polling keeps off the bus while
                ' it works.
                GetPrices()
                Terminal_USB_Busy = False

            End If

        Catch ex As Exception
            ' Clearing the flag here matters. Without it, an exception thrown between setting and
            ' clearing it would stop Timer1_Tick's scanning and hold DoRead in its wait loop.
            Terminal_USB_Busy = False
            WriteLongMessage("XML Instruction", ex.Message)
        End Try

    End Sub

    Private Sub LinkLabel1_LinkClicked(ByVal sender As System.Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles LinkLabel1.LinkClicked
        System.Diagnostics.Process.Start("http://www.vendor.example")
    End Sub

    Private Sub Label3_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)

    End Sub

    ''' <summary>
    ''' Runs only while BackgroundWorkerFTDI is idle. Each open handle is checked with
    ''' FT_GetQueueStatus, and a non-zero status is taken as unplugged: the handle is closed, set to
    ''' Nothing, and its LED turns red. If the bus handle is then missing, or the desk reader handle
    ''' is missing while CheckOfficeRFID is ticked, the discovery worker is started.
    ''' </summary>
    Private Sub TimerFTDI_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TimerFTDI.Tick

        Dim qty As Integer

        If BackgroundWorkerFTDI.IsBusy = False Then

            ' For a numeric handle, Nothing is zero, so throughout the form a zero handle means
            ' "not open".
            If lngHandle_terminal <> Nothing Then
                If FT_GetQueueStatus(lngHandle_terminal, qty) <> 0 Then
                    WriteLongMessage("USB Converter", "Disonnected")
                    CloseDevice(lngHandle_terminal)
                    lngHandle_terminal = Nothing
                    ToolStripStatusLabel1.Text = "USB InReader disconnected!"
                    ToolStripStatusLabel1.ForeColor = Color.Red

                    ToolStripUSB.Image = My.Resources.ledCornerRed

                End If
            End If

            If lngHandle_InReader <> Nothing Then
                If FT_GetQueueStatus(lngHandle_InReader, qty) <> 0 Then
                    WriteLongMessage("USB InReader", "Disonnected")
                    CloseDevice(lngHandle_InReader)
                    lngHandle_InReader = Nothing

                    InReaderLED.Image = My.Resources.ledCornerRed

                End If
            End If
            If lngHandle_terminal = Nothing Or (lngHandle_InReader = Nothing AndAlso CheckOfficeRFID.Checked) Then If BackgroundWorkerFTDI.IsBusy = False Then BackgroundWorkerFTDI.WorkerSupportsCancellation = True : BackgroundWorkerFTDI.RunWorkerAsync()

        End If
    End Sub

    ''' <summary>
    ''' Enumerates the FTDI devices by 0-based index (hence A - 1) and reads each device's
    ''' description and serial number. A device is recognised by that pair: serial 00000002 is
    ''' opened as the reader bus into lngHandle_terminal. Serial 00000010 is opened as the desk
    ''' reader into lngHandle_InReader, but only with CheckOfficeRFID ticked.
    ''' </summary>
    Private Sub BackgroundWorkerFTDI_DoWork(ByVal sender As System.Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles BackgroundWorkerFTDI.DoWork

        Dim USB_Device As String
        Dim FTDI_Description As String = ""
        Dim FTDI_serial As String = ""


        Try

            Call GetTotalDevices(TotalDevices, EnumListDevices.FTDI_LIST_BY_NUMBER_ONLY)  ' Get number of connected FTDI devices

            ' Loop through all devices, printing out their info as we go
            ' FTDI_GetDescription also covers errors in TotalDevices above, i.e. an error condition 
            ' when no devices are connected to USB

            For A = 1 To TotalDevices ' For number of connected FTDI devices
                FTDI_Description = Nothing
                FTDI_serial = Nothing

                Call GetDescription(A - 1, FTDI_Description)
                Call modMyFTDI.GetSerialNumber(A - 1, FTDI_serial)

                ' The description of each device is logged only when LongUSBDescr is already set.
                If LongUSBDescr Then
                    USB_Device = FTDI_Description & " - Serial nr. = " & FTDI_serial

                    If Me.InvokeRequired Then
                        Me.Invoke(New WriteTextSafe(Sub() WriteLongMessage("USB Devices", "found USB Device: " & USB_Device)))
                    Else
                        WriteLongMessage("USB Devices", "found USB Device: " & USB_Device)
                    End If

                    LongUSBDescr = True
                End If

                If FTDI_Description = "SELTATRO RFID" AndAlso FTDI_serial = "00000002" Then ' If RFID Terminal Reader

                    ' InitFTDI must succeed before the device is opened. Success of OpenDeviceNr
                    ' is recognised by its "FT_OK" text.
                    If InitFTDI(A - 1, 100, 9600) = True Then
                        If OpenDeviceNr(A - 1, lngHandle_terminal) = "FT_OK" Then

                            ' WriteLongMessage marshals itself, so it is called directly here. The
                            ' LED image change needs the Invoke wrapper because this runs on a
                            ' worker thread.
                            WriteLongMessage("USB Devices", "RFID Reader device connected")

                            If Me.InvokeRequired Then
                                Me.Invoke(New WriteTextSafe(Sub() ToolStripUSB.Image = My.Resources.ledCornerGreen))
                            Else
                                ToolStripUSB.Image = My.Resources.ledCornerGreen
                            End If

                        End If
                    End If

                ElseIf FTDI_Description = "SELTATRO RFID" AndAlso FTDI_serial = "00000010" AndAlso CheckOfficeRFID.Checked = True Then  ' If RFID Desctop Reader

                    If InitFTDI(A - 1, 5, 9600) = True Then
                        If OpenDeviceNr(A - 1, lngHandle_InReader) = "FT_OK" Then ' v2.0.3.1

                            WriteLongMessage("USB Devices", "RFID Desctop Reader device connected")

                            If Me.InvokeRequired Then
                                Me.Invoke(New WriteTextSafe(Sub() InReaderLED.Image = My.Resources.ledCornerGreen))
                            Else
                                InReaderLED.Image = My.Resources.ledCornerGreen
                            End If

                        End If
                    End If

                End If

            Next A ' for Number of connected FTDI Devices

        Catch ex As Exception
            ' An enumeration error is logged and the worker ends. TimerFTDI starts it again on a
            ' later tick while a handle is still missing.
            WriteLongMessage("USB Device", ex.ToString)
        End Try

    End Sub

    Private Sub FrmMain_SizeChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.SizeChanged

        ' Minimising hides the form so that only the tray icon remains. A double-click on
        ' NotifyIcon1 or the OpenRFIDForm item shows it again.
        If WindowState = FormWindowState.Minimized Then
            Me.Hide()

            NotifyIcon1.BalloonTipText = "Minimized in system tray"
            NotifyIcon1.ShowBalloonTip(500) 'shows balloontip for 500 ms

        End If

    End Sub

    Private Sub FrmMain_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing

        Me.Hide()

        ' Only a close started by the user is cancelled and turned into hiding. Closes for other
        ' reasons go ahead, and the ExitRFIDTerminal item ends the program through Dispose.
        If e.CloseReason = CloseReason.UserClosing Then

            e.Cancel = True
            Me.Hide()

            NotifyIcon1.BalloonTipText = "Minimized in system tray"
            NotifyIcon1.ShowBalloonTip(500) 'shows balloontip for 500 ms

        End If
    End Sub

    Private Sub ExitRFIDTerminal_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ExitRFIDTerminal.Click
        Try
            ' Dispose raises Disposed, and FrmMain_Disposed then closes the TCP link and the USB
            ' handles.
            Dispose()
        Catch ex As Exception

        End Try
    End Sub

    Private Sub OpenRFIDForm_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OpenRFIDForm.Click
        Me.Show()
        Me.Focus()
        WindowState = FormWindowState.Normal
    End Sub

    Private Sub FrmMain_Disposed(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Disposed
        Try

            ' The TCP link is dropped first, then the three USB handles are closed. The "Program
            ' closed." line is written even when closing failed.
            DoDisconnect()

            ' Close USB Device
            CloseDevice(lngHandle_terminal)
            CloseDevice(lngHandle_Fulomat)
            CloseDevice(lngHandle_InReader)

            Me.Close()
        Catch ex As Exception
            WriteLongMessage("System Message", ex.ToString)
        End Try
        WriteLongMessage("Program", "Program closed.")

    End Sub

    Private Sub TextBox_Addr_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TextBox_Addr.TextChanged

    End Sub

    Private Sub TextNewTimeout_MouseHover(ByVal sender As Object, ByVal e As System.EventArgs) Handles TextNewTimeout.MouseHover
        ' Static keeps one ToolTip per handler for the form's lifetime instead of creating a new
        ' one on every hover.
        Static ToolTip1 As New ToolTip()
        ' One unit is 100 ms, so an entry of 25 means 2.5 s.
        ToolTip1.SetToolTip(TextNewTimeout, "Time out RFID inserted (100ms or 0,1s / unit)")
    End Sub

    Private Sub Label6_MouseHover(ByVal sender As Object, ByVal e As System.EventArgs) Handles Label6.MouseHover
        Static ToolTip1 As New ToolTip()
        ToolTip1.SetToolTip(Label6, "Time out RFID inserted (100ms or 0,1s / unit)")

    End Sub

    Private Sub RadioV2_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles RadioV2.CheckedChanged
        SaveSetting("RFID_Terminal", "StartUp", "GlobalReaderType", "V2")
        GlobalReaderType = "V2"
    End Sub

    Private Sub RadioV3_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles RadioV3.CheckedChanged
        SaveSetting("RFID_Terminal", "StartUp", "GlobalReaderType", "V3")
        GlobalReaderType = "V3"
    End Sub

    Private Sub TextBoxOpenDisplay_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TextBoxOpenDisplay.TextChanged
        SaveSetting("RFID_Terminal", "StartUp", "TextBoxOpenDisplay", TextBoxOpenDisplay.Text)
    End Sub

    Private Sub TextBoxLockedDisplay_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TextBoxLockedDisplay.TextChanged
        SaveSetting("RFID_Terminal", "StartUp", "TextBoxLockedDisplay", TextBoxLockedDisplay.Text)
    End Sub

    Private Sub TextBoxChoice_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TextBoxChoice.TextChanged
        SaveSetting("RFID_Terminal", "StartUp", "TextBoxChoice", TextBoxChoice.Text)
    End Sub

    Private Sub NotifyIcon1_MouseDoubleClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles NotifyIcon1.MouseDoubleClick
        Me.Show()
        Me.Focus()
        WindowState = FormWindowState.Normal
    End Sub

    Private Sub ButMySQLOpen_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButMySQLOpen.Click
        Global.RFID_terminal.MySQL.MySQLconnect()
    End Sub

    Private Sub ButtMySQLClose_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtMySQLClose.Click
        Global.RFID_terminal.MySQL.MySQLClose()
    End Sub

    Private Sub BtnXMLFolder_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnXMLFolder.Click

        ' Show the FolderBrowserDialog.
        FolderBrowserDialog1.SelectedPath = Folder_transactions

        ' SelectedPath was preset to the current folder, so cancelling the dialog leaves the
        ' folder unchanged.
        FolderBrowserDialog1.ShowDialog()

        Folder_transactions = FolderBrowserDialog1.SelectedPath

        ' Neo path gia watcher
        FileSystemWatcher1.Path = Folder_transactions
        ' Setting the new path and enabling events starts watching that folder at once. The folder
        ' is also saved for the next start.
        FileSystemWatcher1.EnableRaisingEvents = True

        SaveSetting("RFID_Terminal", "StartUp", "Folder_XML", Folder_transactions)

        LabelXMLPath.Text = "Folder Path: " & FileSystemWatcher1.Path

    End Sub

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click

        Global.RFID_terminal.MySQL.ScanAllFile()

    End Sub

    Private Sub BackgroundWorkerInRFID_DoWork(ByVal sender As System.Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles BackgroundWorkerInRFID.DoWork


    End Sub

    Private Sub TextMySQLServer_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TextMySQLServer.TextChanged
        SaveSetting("RFID_Terminal", "StartUp", "TextMySQLServer", TextMySQLServer.Text)
    End Sub

    Private Sub TextDatabase_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TextDatabase.TextChanged
        SaveSetting("RFID_Terminal", "StartUp", "TextDatabase", TextDatabase.Text)
    End Sub

    Private Sub TextDbUser_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TextDbUser.TextChanged
        SaveSetting("RFID_Terminal", "StartUp", "TextDbUser", TextDbUser.Text)
    End Sub
    Private Sub TextDbPassword_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TextDbPassword.TextChanged
        SaveSetting("RFID_Terminal", "StartUp", "TextDbPassword", TextDbPassword.Text)
    End Sub

    Private Sub FuelomatID_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles FuelomatID.TextChanged
        SaveSetting("RFID_Terminal", "StartUp", "FuelomatID", FuelomatID.Text)
    End Sub
    Private Sub FuelomatPass_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles FuelomatPass.TextChanged
        SaveSetting("RFID_Terminal", "StartUp", "FuelomatPass", FuelomatPass.Text)
    End Sub
    ''' <summary>
    ''' Ticking starts TimerFulomat and opens the SerialFuelomat port, and the LED shows whether the
    ''' port opened. Unticking closes and disposes the port.
    ''' </summary>
    Private Sub CheckFuelomat_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CheckFuelomat.CheckedChanged

        SaveSetting("RFID_Terminal", "StartUp", "CheckFuelomat", CheckFuelomat.Checked)

        If CheckFuelomat.Checked Then

            TimerFulomat.Enabled = True
            ' An interval of 3000 ms means a download attempt every three seconds.
            ' TimerFulomat_Tick skips a tick while the previous run is still busy.
            TimerFulomat.Interval = 3000
            FulomatConnected = False

            Try
                SerialFuelomat.Open()
                If SerialFuelomat.IsOpen Then
                    FuelomatLED.Image = My.Resources.ledCornerGreen
                Else
                    FuelomatLED.Image = My.Resources.ledCornerRed
                End If
                Threading.Thread.Sleep(100)

            Catch ex As Exception
                WriteLongMessage("fueloMat ComPort", ex.Message)
                FuelomatLED.Image = My.Resources.ledCornerRed

            End Try

            If lngHandle_Fulomat <> Nothing Then
                If BackgroundWorkerFulomat.IsBusy = False Then BackgroundWorkerFulomat.WorkerSupportsCancellation = True : BackgroundWorkerFulomat.RunWorkerAsync()

            End If

        Else
            Try

                SerialFuelomat.Close()
                SerialFuelomat.Dispose()

                If SerialFuelomat.IsOpen Then
                    FuelomatLED.Image = My.Resources.ledCornerGreen
                Else
                    FuelomatLED.Image = My.Resources.ledCornerRed
                End If

            Catch ex As Exception
                WriteLongMessage("XML Instruction", ex.Message)

            End Try
        End If
    End Sub

    Private Sub CheckOfficeRFID_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CheckOfficeRFID.CheckedChanged
        SaveSetting("RFID_Terminal", "StartUp", "CheckOfficeRFID", CheckOfficeRFID.Checked)
        If CheckOfficeRFID.Checked = False Then ' Close device when uncheck

            If lngHandle_InReader <> Nothing Then
                ' Close USB Device
                CloseDevice(lngHandle_InReader)
                lngHandle_InReader = Nothing

                InReaderLED.Image = My.Resources.ledCornerRed

            End If

        End If ' If checkOfiice RFID
    End Sub

    Private Sub FileSystemWatcher1_Created(ByVal sender As Object, ByVal e As System.IO.FileSystemEventArgs) Handles FileSystemWatcher1.Created
        If e.Name.Contains("Error_") OrElse e.Name.Contains("Duplicate_") Then Exit Sub 'Mono reports a rename as Created
        ' Waits 100 ms so the writer of the new file has a moment before CheckFileRecord reads it.
        Thread.Sleep(100)

        Global.RFID_terminal.MySQL.CheckFileRecord(Folder_transactions & "\" & e.Name)

    End Sub

    Private Sub TextIDTest_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TextIDTest.TextChanged
        ' Non-numeric text or a value above 14 is replaced by "1". For example, "15" becomes "1".
        If IsNumeric(TextIDTest.Text) = False OrElse CInt(TextIDTest.Text) > 14 Then TextIDTest.Text = "1"
    End Sub

    Private Sub SerialFuelomat_DataReceived(ByVal sender As System.Object, ByVal e As System.IO.Ports.SerialDataReceivedEventArgs) Handles SerialFuelomat.DataReceived

        ' Runs on a serial-port thread and also when the download worker's wait loops call it
        ' directly. New text is appended to FueloBuffer, which the worker checks and clears
        ' between steps. The text box update is marshalled to the UI thread.
        FueloBuffer += SerialFuelomat.ReadExisting

        If Me.InvokeRequired Then
            Me.Invoke(New WriteTextSafe(Sub() TextInputBuffer.Text = FueloBuffer))
        Else
            TextInputBuffer.Text = FueloBuffer
        End If

    End Sub

    Private Sub ComboComFuelomat_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ComboComFuelomat.SelectedIndexChanged
        SaveSetting("RFID_Terminal", "StartUp", "ComboComFuelomat", ComboComFuelomat.SelectedIndex)
        SerialFuelomat.Close() 'an open port's name can't be changed
        SerialFuelomat.PortName = ComboComFuelomat.SelectedItem
        If CheckFuelomat.Checked Then CheckFuelomat_CheckedChanged(CheckFuelomat, e) 'opens the new port
    End Sub

    Private Sub SerialFuelomat_ErrorReceived(ByVal sender As System.Object, ByVal e As System.IO.Ports.SerialErrorReceivedEventArgs) Handles SerialFuelomat.ErrorReceived

        WriteLongMessage("SerialFuelomat Error", e.EventType.ToString)

    End Sub

    Private Sub Button2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button2.Click
        Send_Key_to_Console(TextTest.Text, TextIDTest.Text)
    End Sub

    Private Sub ComboLEDOut_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As EventArgs) Handles ComboLEDOut.SelectedIndexChanged

        SaveSetting("RFID_Terminal", "StartUp", "ComboLEDOut", ComboLEDOut.SelectedIndex)

    End Sub

    Private Sub Button3_Click(ByVal sender As Object, ByVal e As EventArgs) Handles Button3.Click

        ' Log File dialog
        Dim OpenFileDialog1 As New OpenFileDialog()

        OpenFileDialog1.InitialDirectory = LogFolder
        OpenFileDialog1.FilterIndex = 2
        OpenFileDialog1.RestoreDirectory = True

        If OpenFileDialog1.ShowDialog() = DialogResult.OK Then
            Try
                ' Process.Start opens the chosen log file with the program associated with its
                ' type.
                Process.Start(OpenFileDialog1.FileName)

            Catch Ex As Exception
                MessageBox.Show("Cannot read file from disk. Original error: " & Ex.Message)
            End Try
        End If

    End Sub

    Private Sub LinkAbout_LinkClicked(ByVal sender As System.Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles LinkAbout.LinkClicked
        AboutBox.Show()
    End Sub

    Private Sub ButtonDir_Click(ByVal sender As Object, ByVal e As EventArgs) Handles ButtonDir.Click

        ' Directory Dialog
        ' Set a default path.
        Dim path As String = AppDomain.CurrentDomain.BaseDirectory
        ' Create an instance of the open file dialog box.
        Dim openFileDialog1 As OpenFileDialog = New OpenFileDialog()
        ' Set the initial directory.
        openFileDialog1.InitialDirectory = path
        openFileDialog1.ShowDialog()

    End Sub

End Class
