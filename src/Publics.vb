' Holds the shared state for the RFID readers, the serial terminal and the employee list, along
' with the framing routines used to talk to the terminal. Outgoing packets go through SendSerial,
' which gets a two-byte CRC from Generate_CRC and appends it before writing to the terminal
' handle. Replies are polled by Received_Answer or TerminalAnswerOK. A reply is accepted only when
' Check_CRC recomputes the same CRC over all but its last two bytes. All three I/O routines use
' lngHandle_terminal, so it must be set before any of them is called.
Imports System.Threading

Public Module Publics
    ''' <summary>
    ''' Readers array
    ''' </summary>
    Public ReaderKey As String = Nothing
    ''' <summary>
    ''' Both arrays have upper bound 13, so each holds 14 slots, indexed 0 to 13.
    ''' </summary>
    Public ReaderType(13) As String
    Public Got_RFID(13) As String
    ''' <summary>
    ''' Readers timers
    ''' </summary>
    Public ReaderTimeOuts(7) As Integer
    ''' <summary>
    ''' Проверка используется ли в данный момент Терминал
    ''' </summary>
    Public Terminal_USB_Busy As Boolean = False
    Public Read_packet As String
    Public Read_terminal As String
    ''' <summary>
    ''' The device handles are kept as String values; SendSerial and both receive functions pass
    ''' only lngHandle_terminal to the buffer, send and read calls.
    ''' </summary>
    Public lngHandle_terminal As String
    Public lngHandle_InReader As String
    Public lngHandle_Fulomat As String
    Public Emploees_message As Boolean

    Public I As Integer
    Public A As Integer

    Public Folder_transactions As String
    ''' <summary>
    ''' Seconds an employee's greeting stays on a reader's display before the main message comes back
    ''' </summary>
    Public Const message_timeout As Integer = 10
    Public Class ReceivedRFID
        Public ID As Integer
        Public Enable As Boolean
        Public RFID As String
        Public Service As Integer
        Public Working As Boolean
    End Class

    ''' <summary>
    ''' No element type is declared, so this is an Object array of 16 slots, 0 to 15.
    ''' </summary>
    Public Tanks(15)

    Public emploees As New List(Of emploee)
    ''' <summary>
    ''' liveemploee stores in_time as a String, while emploee keeps DateTime values.
    ''' </summary>
    Public live_workers As New List(Of liveemploee)
    Public Class emploee
        Public em_code As String
        Public em_rfid As String
        Public first_name As String
        Public last_name As String
        Public in_time As DateTime
        Public out_time As DateTime
        Public working As Boolean
        Public LastReader As Integer
        Public LCDLine1 As String
        Public LCDLine2 As String
        Public LCDmessage As Boolean
        Public LastMessageTime As TimeSpan
    End Class

    Public Class liveemploee
        Public em_code As String
        Public in_time As String
    End Class

    Public EmplMainMessage As New EmploeesMainMessage
    ''' <summary>
    ''' A new Stopwatch is stopped and measures nothing until Start or Restart is called on it.
    ''' </summary>
    Public EmplMessageTimeout As New Stopwatch
    'Статичный Мастер ключ , Светодиоды - синхронизируются в ПК, Звук - находятся в Платах
    Public Master_key As String = "MASTER_KEY_PLACEHOLDER"
    Public Class EmploeesMainMessage
        Public Enable As Boolean = True
        Public LCDLine1 As String = "PC connected!"
        Public LCDLine2 As String
    End Class

    Public ScanningSilent As Boolean = False


    Public CookieContainer As New System.Net.CookieContainer()
    Public GlobalReaderType As String
    Public WebRequestOk As Boolean


    ''' <summary>
    ''' Key codes not listed, such as 11, 12, 14, 15 or anything above 19, return Nothing, so
    ''' callers must check for Nothing before using the label.
    ''' </summary>
    Public Function ConvertPressedKey(Key As Integer) As String
        Select Case Key
            Case 0
                Return "0"
            Case 1
                Return "1"
            Case 2
                Return "2"
            Case 3
                Return "3"
            Case 4
                Return "4"
            Case 5
                Return "5"
            Case 6
                Return "6"
            Case 7
                Return "7"
            Case 8
                Return "8"
            Case 9
                Return "9"
            Case 10
                Return "Esc"
            Case 19
                Return "Enter"
            Case 17
                Return "*"
            Case 18
                Return "#"
            Case 13
                Return "B"
            Case 16
                Return "C"
            Case Else
                Return Nothing
        End Select
    End Function

    Public Sub SendSerial(Packet As String)
        Dim Send_CRC As Integer
        Dim CRCMore As Integer
        Dim CRCLess As Integer

        ' The receive buffer is purged first, so a following Received_Answer or TerminalAnswerOK
        ' read only sees bytes that arrive after this packet.
        ClearBuffer(lngHandle_terminal, EnumPurgeRxTx.FT_PURGE_RX)
        Send_CRC = Generate_CRC(Packet)
        ' Example: a CRC of &H1234 gives CRCMore &H12 and CRCLess &H34, appended high byte first,
        ' which is the order Check_CRC reads them back.
        CRCMore = Send_CRC >> 8
        CRCLess = Send_CRC And &HFF
        Packet = Packet & Chr(CRCMore) & Chr(CRCLess)
        SendData(lngHandle_terminal, Packet)
        'Monitor
        If FrmMain.InvokeRequired And FrmMain.CheckDataMonitor.Checked Then
            FrmMain.Invoke(Sub() FrmMain.LabelDataOut.Text = HexView(Packet))
        Else
            If FrmMain.CheckDataMonitor.Checked Then
                FrmMain.LabelDataOut.Text = HexView(Packet)
            End If
        End If
    End Sub

    ''' <summary>
    ''' CRC-16 with polynomial &amp;H8005 and a zero start value. It uses a 32-bit register with the
    ''' polynomial in the upper half and each 16-bit data word fed into the lower half. An empty
    ''' packet throws, because elements 0 and 1 must exist.
    ''' </summary>
    Public Function Generate_CRC(ByVal Packet As String) As Integer
        Dim CRC_REF As Integer = &H80050000
        Dim CRC As UInt16
        Dim ChangeData As Integer
        Dim InsideIndex As Integer
        Dim PacketLength As Integer
        PacketLength = Len(Packet)
        ' With a zero start value, leading zero bits do not change the remainder. Padding an odd
        ' packet with a leading Chr(0) therefore gives the same CRC while allowing whole 16-bit
        ' steps.
        If PacketLength Mod 2 = 1 Then
            Packet = Chr(0) & Packet
            PacketLength += 1
        End If
        Dim Packet_str = Packet.ToCharArray()
        ' The first two characters go straight into the upper half. Example: "A" becomes
        ' Chr(0)&"A", the register starts at &H00410000, the word loop does not run, and only the
        ' flushing shifts below produce the result.
        ChangeData = Asc(Packet_str(0))
        ChangeData = ChangeData << 8
        ChangeData = ChangeData Or Asc(Packet_str(1))
        ChangeData = ChangeData << 16

        For index = 2 To PacketLength - 2 Step 2
            CRC = Asc(Packet_str(index))
            CRC = CRC << 8
            CRC = CRC Or Asc(Packet_str(index + 1))
            ChangeData = ChangeData Or CRC
            For InsideIndex = 1 To 16 Step 1
                ' When the top bit is set, the shift is followed by an XOR with the polynomial; VB
                ' shifts on Integer drop the overflowing bit without raising an overflow error.
                If ChangeData And &H80000000 Then
                    ChangeData <<= 1
                    ChangeData = ChangeData Xor CRC_REF
                Else
                    ChangeData <<= 1
                End If
            Next
        Next
        ' Sixteen more shifts feed in a zero word, pushing the last data word fully through the
        ' division.
        For InsideIndex = 1 To 16 Step 1
            If ChangeData And &H80000000 Then
                ChangeData <<= 1
                ChangeData = ChangeData Xor CRC_REF
            Else
                ChangeData <<= 1
            End If
        Next
        ' >> on a negative Integer sign-extends, so the And &HFFFF mask keeps only the 16
        ' remainder bits.
        ChangeData = (ChangeData >> 16) And &HFFFF
        Generate_CRC = ChangeData
    End Function

    ''' <summary>
    ''' Waits up to TimeOut milliseconds for InComWaitBytes bytes. It returns the buffer if the CRC
    ''' checks out; otherwise it returns the literal "No Anwer...", which callers must compare
    ''' against.
    ''' </summary>
    Public Function Received_Answer(ByRef InComWaitBytes As Integer, ByRef TimeOut As Integer) As String
        Dim InCom_Buffer As String
        Dim BytesRead As Long
        InCom_Buffer = Space(InComWaitBytes)
        Dim WaitDateTime As Date
        WaitDateTime = DateTime.Now.AddMilliseconds(TimeOut)
        While DateTime.Now < WaitDateTime 'Если за время таймаута приняли ожидаемое количество байт, дальше не считываем
            ' DoEvents keeps the form responsive during the busy wait.
            Application.DoEvents()
            FTDI_Describe = ReadData(lngHandle_terminal, InCom_Buffer, Len(InCom_Buffer), BytesRead)
            If BytesRead >= InComWaitBytes Then Exit While
        End While
        ' The CRC is checked over the first BytesRead characters only.
        If BytesRead >= InComWaitBytes AndAlso Check_CRC(InCom_Buffer, BytesRead) Then
            Received_Answer = InCom_Buffer
        Else
            Received_Answer = "No Anwer..."
        End If
    End Function
    ''' <summary>
    ''' Проверка на наличие посланного сообщения о смене уровня в платах
    ''' </summary>
    ''' <returns></returns>
    Public Function TerminalAnswerOK(ByRef ID As Integer) As Boolean
        ' A terminal acknowledgement is a fixed nine bytes, awaited for 100 ms.
        Dim AnswerSize As Integer = 9 ' Size of Answer from Terminal
        Dim BytesRead As Long
        Dim InCom_Buffer As String = Space(AnswerSize)
        Dim WaitDateTime As Date
        WaitDateTime = DateTime.Now.AddMilliseconds(100) 'с учетом плавающих коммуникации
        While DateTime.Now < WaitDateTime 'Если за время таймаута приняли ожидаемое количество байт, дальше не считываем
            Application.DoEvents()
            FTDI_Describe = ReadData(lngHandle_terminal, InCom_Buffer, Len(InCom_Buffer), BytesRead)
            If BytesRead >= AnswerSize Then Exit While
        End While

        If BytesRead >= AnswerSize Then
            If Check_CRC(InCom_Buffer, BytesRead) Then
                ' Example: ID 3 gives Chr(2)&"U03OK!", while ID 123 formats to "U123OK!". Contains
                ' accepts the match anywhere in the buffer.
                If InCom_Buffer.Contains(Chr(2) & "U" & Format(ID, "00") & "OK!") = True Then
                    Return True
                Else
                    Return False
                End If
            Else
                Return False
            End If
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' Проверка  CRC . SliceUnSlice - в функции Слайс где вместо chr(0) добавляется символ 0x40, по факту CRC не увеличивается , в функции Анслайс, в полученном пакете '64 0 C D' - заранее перобразуем chr(0)
    ''' </summary>
    ''' <param name="Packet"></param>
    ''' <param name="Len_received"></param>
    ''' <returns></returns>
    Public Function Check_CRC(ByVal Packet As String, ByVal Len_received As Integer) As Boolean
        Dim CRC_REF As Integer = &H80050000
        Dim CRC As UInt16
        Dim CRC_Received As UInt16 = 0
        Dim ChangeData As Integer
        Dim InsideIndex As Integer
        Try
            ' The two CRC characters do not change parity, so the data part is odd exactly when
            ' Len_received is. A leading Chr(0) pads it without moving the CRC off the end or
            ' changing the computed value.
            If Len_received Mod 2 = 1 Then
                Packet = Chr(0) & Packet
                Len_received += 1
            End If
            Dim Packet_str = Packet.ToCharArray
            CRC_Received = Asc(Packet_str(Len_received - 2)) 'Принятой пакет , последние 2 байта CRC . из ACII конвертируем в 2байта - первый байт в найблаьший разряд остаток  очищаем , подставляем второй байт , получаем 2-байт из  ACII (Более тяжелый байт перед более легким)
            CRC_Received = CRC_Received << 8
            CRC_Received = CRC_Received Or Asc(Packet_str(Len_received - 1))

            Dim d As Integer

            ChangeData = Asc(Packet_str(0))
            ChangeData = ChangeData << 8
            ChangeData = ChangeData Or Asc(Packet_str(1))
            ChangeData = ChangeData << 16

            ' The loop stops at Len_received - 4, so the last word fed is at indices
            ' Len_received-4 and Len_received-3. Example: in a 6-character frame, chars 0 and 1
            ' are loaded, chars 2 and 3 are fed, and chars 4 and 5 are the compared CRC.
            For d = 2 To Len_received - 4 Step 2
                CRC = Asc(Packet_str(d))
                CRC = CRC << 8
                CRC = CRC Or Asc(Packet_str(d + 1))
                ChangeData = ChangeData Or CRC
                For InsideIndex = 1 To 16 Step 1
                    If ChangeData And &H80000000 Then
                        ChangeData <<= 1
                        ChangeData = ChangeData Xor CRC_REF
                    Else
                        ChangeData <<= 1
                    End If
                Next
            Next

            For InsideIndex = 1 To 16 Step 1
                If ChangeData And &H80000000 Then
                    ChangeData <<= 1
                    ChangeData = ChangeData Xor CRC_REF
                Else
                    ChangeData <<= 1
                End If
            Next
            ChangeData = (ChangeData >> 16) And &HFFFF
        Catch ex As Exception
            Return False
        End Try
        ' Both values are non-negative 16-bit numbers at this point, so the Integer and UInt16
        ' compare directly.
        If ChangeData = CRC_Received Then Return True 'Принятый CRC надо сравнять по формату , сделаем тоже 2 байтный 
        Return False
    End Function
End Module
