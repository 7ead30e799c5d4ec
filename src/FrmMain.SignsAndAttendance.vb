' Runs the main form's background MySQL upkeep, the serial LED price signs, timed relay clears on
' the RFID readers, saved startup options and the employee attendance list. TimerMySql_Tick picks
' a job from the connection state, stores it in BRW_mySQL_Index and starts BackgroundWorkerMySql,
' whose DoWork reads that field back. GetPrices and the display test and address buttons all go
' through SendToDisplay, which sends a packet, waits for a reply and checks it. Relay clears are
' driven by the ReaderTimeOuts array and ReaderStopwatch0 and hold Terminal_USB_Busy while they
' use the port. GetRFIDUsers fills emploees, which DoLiveWorkList reads to write out the workers
' currently in.
Imports MySql.Data.MySqlClient
Imports System.IO.Ports.SerialPort
Imports System.Data.Odbc
Imports System.IO
Imports System.Threading
Imports System.ComponentModel
Imports Newtonsoft.Json

Partial Public Class FrmMain
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' The job name comes from BRW_mySQL_Index, set by TimerMySql_Tick just before RunWorkerAsync.
    ''' Any other value does nothing.
    ''' </summary>
    Private Sub BackgroundWorkerMySql_DoWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs) Handles BackgroundWorkerMySql.DoWork
        If BRW_mySQL_Index = "ScanAllFile" Then
            Dim ScanCall As MethodInvoker = AddressOf Global.RFID_terminal.MySQL.ScanAllFile
            ' Inside DoWork, InvokeRequired is true, so the scan is marshalled onto the UI thread
            ' and the worker waits for it.
            If InvokeRequired Then Invoke(ScanCall) Else ScanCall.Invoke()
        ElseIf BRW_mySQL_Index = "OpenConnection" Then
            Dim ConnectCall As MethodInvoker = AddressOf Global.RFID_terminal.MySQL.MySQLconnect
            Dim CreateTableCall As MethodInvoker = AddressOf Global.RFID_terminal.MySQL.CreateTable
            ' Invoke blocks until each call returns, so the connection opens before CreateTable
            ' runs. The timer is re-enabled only after both calls have finished.
            If InvokeRequired Then
                Invoke(ConnectCall)
                Invoke(CreateTableCall)
                Invoke(CType(Sub() TimerMySql.Enabled = True, MethodInvoker))
            Else
                ConnectCall.Invoke()
                CreateTableCall.Invoke()
                TimerMySql.Enabled = True
            End If
        End If
    End Sub

    ''' <summary>
    ''' The tick stops its own timer as soon as MySQL is unchecked. It starts no work while the
    ''' worker is busy or no connection object exists.
    ''' </summary>
    Private Sub TimerMySql_Tick(sender As Object, e As System.EventArgs) Handles TimerMySql.Tick
        If CheckMySQL.Checked = False Then
            TimerMySql.Enabled = False
            Exit Sub
        End If

        Global.RFID_terminal.MySQL.CheckConnection()
        If BackgroundWorkerMySql.IsBusy = False Then
            If Not Global.RFID_terminal.MySQL.conn Is Nothing Then
                ' A closed connection is reopened and an open one is scanned. For any other state
                ' the index keeps its last value, so the worker repeats the previous job.
                If Global.RFID_terminal.MySQL.conn.State = ConnectionState.Closed Then
                    BRW_mySQL_Index = "OpenConnection"
                ElseIf Global.RFID_terminal.MySQL.conn.State = ConnectionState.Open Then
                    BRW_mySQL_Index = "ScanAllFile"
                End If
                BackgroundWorkerMySql.WorkerSupportsCancellation = True
                BackgroundWorkerMySql.RunWorkerAsync()
            End If
        End If
    End Sub

    Private Sub TerminalEnable_CheckedChanged(sender As Object, e As EventArgs) Handles TerminalEnable.CheckedChanged
        ' The option is persisted with SaveSetting under the RFID_Terminal/StartUp key on every
        ' change, like the other option handlers below.
        SaveSetting("RFID_Terminal", "StartUp", "TerminalEnable", TerminalEnable.Checked)
    End Sub

    Private Sub ButtonOpenTerminal_Click(sender As Object, e As EventArgs) Handles ButtonOpenTerminal.Click
        TerminalForm.Show()
    End Sub

    Private Sub TimerDelayRFID_Tick(sender As Object, e As EventArgs) Handles TimerDelayRFID.Tick
    End Sub

    ''' <summary>
    ''' Walks every grid row. Cell 0 holds the enabled flag, cell 1 the display address and cell 2
    ''' an index into Tanks.
    ''' </summary>
    Private Sub GetPrices()  'Get Prices for signals here.
        Dim DataSigns As String
        Dim TableLine As Integer
        Dim DisplayNum As Integer
        Dim ColNumb As Integer
        Dim TankPrice As Decimal
        Dim TankPrice_str As String

        For TableLine = 1 To DataGridDisplays.RowCount
            DataSigns = DataGridDisplays.Rows(TableLine - 1).Cells(0).Value
            DisplayNum = DataGridDisplays.Rows(TableLine - 1).Cells(1).Value
            ColNumb = DataGridDisplays.Rows(TableLine - 1).Cells(2).Value
            TankPrice_str = Tanks(ColNumb)
            ' Separators are stripped so the price goes out as whole digits. For example, "1.259"
            ' becomes "1259" and is sent as "1259", and "1,5" becomes "15" and is sent as "0015".
            If TankPrice_str <> Nothing Then
                TankPrice_str = TankPrice_str.Replace(".", "")
                TankPrice_str = TankPrice_str.Replace(",", "")
            End If
            TankPrice = TankPrice_str
            If DataSigns <> Nothing Then
                ' Only rows whose flag text contains "True" are sent. Cell 3 then shows the sent
                ' price.
                If DataSigns.Contains("True") Then
                    DataGridDisplays.Rows(TableLine - 1).Cells(3).Value = TankPrice.ToString("0000")
                    ' The frame is Chr(1), "U", a fixed byte, the two-digit address (3 gives
                    ' "03"), a byte specific to this message, the four-digit price and Chr(4).
                    Dim msg = Chr(&H1) & "U" & Chr(170) & Format(DisplayNum, "00") & Chr(193) & TankPrice.ToString("0000") &
                      Chr(4)
                    ' A 9-byte reply containing "OK!" colours the price cell green. An error or
                    ' any other reply colours it red.
                    If SendToDisplay(msg, 9).Contains("OK!") Then
                        DataGridDisplays.Rows(TableLine - 1).Cells(3).Style.BackColor = Color.LightGreen
                    Else
                        DataGridDisplays.Rows(TableLine - 1).Cells(3).Style.BackColor = Color.Red
                    End If
                End If

            End If
        Next
        DataGridDisplays.Invalidate() 'Mono does not repaint a cell when only its style's colour changes
    End Sub

    Private Sub ButtonTestDisplay_Click(sender As Object, e As EventArgs) Handles ButtonTestDisplay.Click
        ' A non-numeric address is ignored silently.
        If IsNumeric(TextBoxAdd.Text) = False Then Exit Sub
        Dim AddressOfDisplay = CInt(TextBoxAdd.Text)
        TextBoxTest.Text = "Replay..."
        Dim msg = Chr(&H1) & "U" & Chr(170) & Format(AddressOfDisplay, "00") & Chr(210) & Chr(4)
        Dim Reply = SendToDisplay(msg, 11)
        ' Success is judged by the Chr(2) & "U" start in the 11-byte reply. A failed send returns
        ' "Error...", which never contains it.
        If Reply.Contains(Chr(2) & "U") = True Then
            ButtonTestDisplay.BackColor = Color.SpringGreen
            TextBoxTest.Text = Reply
        Else
            ButtonTestDisplay.BackColor = Color.Red
        End If
    End Sub

    Private Sub ButtonSetDisplay_Click(sender As Object, e As EventArgs) Handles ButtonSetDisplay.Click
        ' Both boxes must be numeric. Moving display 3 to 12 puts "03" and then "12" into the
        ' frame.
        If IsNumeric(TextBoxAdd.Text) = False Or IsNumeric(TextBoxNewAdd.Text) = False Then Exit Sub
        Dim AddressOfDisplay = CInt(TextBoxAdd.Text)
        Dim NewAddressOfDisplay = CInt(TextBoxNewAdd.Text)
        Dim msg = Chr(&H1) & "U" & Chr(170) & Format(AddressOfDisplay, "00") & Chr(177) &
                  Format(NewAddressOfDisplay, "00") & Chr(4)
        Dim Reply = SendToDisplay(msg, 9)
        If Reply.Contains("OK!") = True Then
            ButtonSetDisplay.BackColor = Color.SpringGreen
        Else
            ButtonSetDisplay.BackColor = Color.Red
        End If
    End Sub

    ''' <summary>
    ''' Sends the packet, then polls ReadData for up to 400 ms, leaving early once ReceiveBytes
    ''' bytes have arrived. The reply is returned only when Check_CRC accepts it with the received
    ''' count. A CRC failure or any exception returns "Error...", which callers treat as failure.
    ''' </summary>
    Private Function SendToDisplay(ByRef packet As String, ReceiveBytes As Integer) As String
        Dim BytesReceived_Long As Long
        Try
            SendSerial(packet)
            ' The buffer is pre-sized to the expected reply and passed with its length.
            Dim AnswerString As String = Space(ReceiveBytes)
            Dim limittime As Date
            limittime = DateTime.Now.AddMilliseconds(400)
            Do While (DateTime.Now < limittime)
                ' DoEvents keeps the form responsive during the busy wait, so other handlers can
                ' run while this one is waiting.
                Application.DoEvents()
                FTDI_Describe = ReadData(lngHandle_terminal, AnswerString, Len(AnswerString), BytesReceived_Long)
                If BytesReceived_Long >= ReceiveBytes Then
                    Exit Do
                End If
            Loop
            If Check_CRC(AnswerString, CInt(BytesReceived_Long)) Then
                Return AnswerString
            Else : Return "Error..."
            End If

        Catch ex As Exception
            Return "Error..."
        End Try
    End Function

    Private Sub BtnSaveDisplays_Click(sender As Object, e As EventArgs) Handles BtnSaveDisplays.Click
        SaveDisplaysTable()
    End Sub

    'Stores the rows of the LED signs table; Load restores them
    Private Sub SaveDisplaysTable()
        Dim Count As Integer = 0
        For Each Row As DataGridViewRow In DataGridDisplays.Rows
            If Row.IsNewRow Then Continue For
            ' Each row is stored as "flag;address;column" under Row0, Row1 and so on, for example
            ' "True;3;2". Count records how many to read back.
            SaveSetting("RFID_Terminal", "Displays", "Row" & Count, CBool(Row.Cells(0).Value) & ";" & Row.Cells(1).Value & ";" & Row.Cells(2).Value)
            Count += 1
        Next
        ' Count is written even when it is zero, so a cleared table is stored as empty.
        SaveSetting("RFID_Terminal", "Displays", "Count", Count)
    End Sub

    Private Sub ButClearTableSigns_Click(sender As Object, e As EventArgs) Handles ButClearTableSigns.Click
        ' Clearing saves at once, so the stored table is emptied too.
        DataGridDisplays.Rows.Clear()
        SaveDisplaysTable()
    End Sub

    Private Sub ButtPassword_Click(sender As Object, e As EventArgs) Handles ButtPassword.Click
    End Sub

    Private Sub CheckPointCheck_CheckedChanged(sender As Object, e As EventArgs) Handles CheckPointCheck.CheckedChanged
        SaveSetting("RFID_Terminal", "StartUp", "CheckPointCheck", CheckPointCheck.Checked)
    End Sub

    Private Sub TimerStopwatchReader_Tick(sender As Object, e As System.EventArgs) Handles TimerStopwatchReader.Tick
        ' Only one reader is serviced per tick, and reader 0 takes priority. Both readers share
        ' ReaderStopwatch0, which stops only when neither has a timeout left. A timeout is cleared
        ' only after the relay clear succeeds, so a failed clear is retried on the next tick.
        If ReaderTimeOuts(0) > 0 Then
            If TimeSpan.FromSeconds(ReaderTimeOuts(0)) < ReaderStopwatch0.Elapsed Then
                ' Reader slot 0 maps to reader address 1 and slot 1 to address 2.
                If SendClearRelays(1) = True Then
                    ReaderTimeOuts(0) = 0
                    If ReaderTimeOuts(1) = 0 Then ReaderStopwatch0.Stop()
                End If
            End If
        ElseIf ReaderTimeOuts(1) > 0 Then
            If TimeSpan.FromSeconds(ReaderTimeOuts(1)) < ReaderStopwatch0.Elapsed Then
                If SendClearRelays(2) = True Then
                    ReaderTimeOuts(1) = 0
                    ReaderStopwatch0.Stop()
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Waits, pumping events, until BackgroundWorker1 is idle, then holds Terminal_USB_Busy for the
    ''' exchange. Every return path clears the flag again.
    ''' </summary>
    Private Function SendClearRelays(ByVal Reader As Integer) As Boolean
        While BackgroundWorker1.IsBusy = True
            Application.DoEvents()
        End While
        Terminal_USB_Busy = True
        ' Same framing as the sign packets, with a clear-relays byte and a single null byte as
        ' payload.
        Dim msg_c = Chr(&H1) & "U" & Chr(170) & Format(Reader, "00") & Chr(165) & vbNullChar &
                    Chr(4)
        Try
            Publics.SendSerial(msg_c)
            ' After a confirmed clear, the reader's display is set to "Ready!" and True lets the
            ' timer drop that reader's timeout.
            If TerminalAnswerOK(Reader) Then
                ToolStripStatusLabel1.Text = "Response OK!"
                SendMessageToReader(Reader, 1, "Ready!")
                Terminal_USB_Busy = False
                Return True
            Else
                WriteLongMessage("Sending to Reader", "Error while sending Output Status to Reader " & Reader)
                Terminal_USB_Busy = False
                Return False
            End If
        Catch ex As Exception
            WriteLongMessage("Sending to Reader", ex.Message)
            ' An exception also turns the USB status light red. A plain negative answer only logs.
            ToolStripUSB.Image = My.Resources.ledCornerRed
            Terminal_USB_Busy = False
            Return False
        End Try
    End Function

    Private Sub CheckDataMonitor_CheckedChanged(sender As Object, e As EventArgs) Handles CheckDataMonitor.CheckedChanged
        SaveSetting("RFID_Terminal", "StartUp", "CheckDataMonitor", CheckDataMonitor.Checked)
        If CheckDataMonitor.Checked = False Then
            ' Turning the monitor off blanks both data labels, so stale traffic is not left on
            ' screen.
            LabelDataOut.Text = ""
            LabelDataIn.Text = ""
        End If
    End Sub

    Private Sub CheckAttendance_CheckedChanged(sender As Object, e As EventArgs) Handles CheckAttendance.CheckedChanged
        SaveSetting("RFID_Terminal", "StartUp", "CheckAttendance", CheckAttendance.Checked)
    End Sub

    Private Sub AppHost_TextChanged(sender As Object, e As EventArgs) Handles AppHost.TextChanged
        ' Saved on every keystroke, so the stored host follows each edit.
        SaveSetting("RFID_Terminal", "StartUp", "AppHost", AppHost.Text)
    End Sub

    Private Sub TokenTextBox_TextChanged(sender As Object, e As EventArgs) Handles TokenTextBox.TextChanged
        SaveSetting("RFID_Terminal", "StartUp", "TokenTextBox", TokenTextBox.Text)
    End Sub

    Private Sub GetRefresh_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles GetRefresh.Click
        GetRFIDUsers()
    End Sub

    ''' <summary>
    ''' If the web request fails, the employee list is read from the cached jsonlist.txt (empty when
    ''' there is none yet). In either case the list is written back to that file, so a successful
    ''' online load refreshes the cache.
    ''' </summary>
    Private Sub GetRFIDUsers()
        OnlineAttendance.Image = My.Resources.ledCornerOrange
        Dim response As String = WebService.GetConnection("getuserslist", "0000000000")
        Debug.Print(response)
        ' Offline, the cached list is used with the LCD line showing "Off Line". Online, the line
        ' shows "On Line".
        If WebRequestOk = False Then
            OnlineAttendance.Image = My.Resources.ledCornerRed
            EmplMainMessage.LCDLine1 = "Off Line"
            response = If(File.Exists(SettingsFolder & "jsonlist.txt"), File.ReadAllText(SettingsFolder & "jsonlist.txt"), "[]")
        Else
            OnlineAttendance.Image = My.Resources.ledCornerGreen
            EmplMainMessage.LCDLine1 = "On Line"
        End If
        EmplMainMessage.Enable = True
        ' The response is parsed late-bound. Each entry must carry first_name, last_name, em_code
        ' and em_rfid.
        values = JsonConvert.DeserializeObject(Of Object)(response)
        ListEmployee.Items.Clear()
        ' The employee list takes the length of the new one; the entries it keeps keep their state.
        If emploees.Count < values.count Then
            I = values.count - emploees.Count
            For A = 0 To I - 1
                emploees.Add(New emploee)
            Next
        End If
        ' Trims the list to the new length. With 5 kept entries and 3 new ones, this removes 2.
        ' After the loop above has grown the list, the count to remove is 0.
        emploees.RemoveRange(values.count, emploees.Count - values.count)
        I = 0
        For Each v In values
            ListEmployee.Items.Add(v("first_name") & " " & v("last_name") & " " & v("em_code"))
            ' Entries are overwritten by position, so any other state an entry holds stays with
            ' its index, not with its employee.
            emploees(I).em_code = v("em_code")
            emploees(I).em_rfid = v("em_rfid")
            emploees(I).first_name = v("first_name")
            emploees(I).last_name = v("last_name")
            I = I + 1
        Next
        File.WriteAllText(SettingsFolder & "jsonlist.txt", response)
    End Sub

    Sub DoLiveWorkList()
        ' Rebuilt from scratch on each call, listing only employees marked working, with their in
        ' time as HH:mm:ss. The file is overwritten with the JSON array.
        live_workers.Clear()
        For Each row In emploees
            If row.working = True Then
                live_workers.Add(New liveemploee With {.em_code = row.em_code, .in_time = Format(row.in_time, "HH:mm:ss")})
            End If
        Next
        File.WriteAllText(SettingsFolder & "live_workers.txt", JsonConvert.SerializeObject(live_workers))
    End Sub

    Private Sub TestButt_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TestButt.Click
        I = 0
    End Sub

    Private Sub Attendance_Click(sender As Object, e As EventArgs) Handles Attendance.Click

    End Sub

    Private Sub Label34_Click(sender As Object, e As EventArgs) Handles Label34.Click

    End Sub

    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub
End Class
