Imports System.Runtime.InteropServices

'The program's wrapper of FTDI's D2XX driver API (FTD2XX.DLL). Strings become bytes and back with Asc/Chr.
Module modMyFTDI

    Public Enum EnumListDevices As Integer
        ''' <summary>
        ''' Passed as the flags of GetTotalDevices so that FT_ListDevices only reports how many
        ''' devices there are.
        ''' </summary>
        FTDI_LIST_BY_NUMBER_ONLY = &H80000000
    End Enum

    Public Enum EnumPurgeRxTx As Integer
        ''' <summary>
        ''' These are the masks for ClearBuffer; FT_PURGE_RX Or FT_PURGE_TX, which is 3, purges both
        ''' queues in one call.
        ''' </summary>
        FT_PURGE_RX = 1
        FT_PURGE_TX = 2
    End Enum

    ''' <summary>
    ''' ListByIndex combines this with one of the two flags below, so FT_ListDevices fills a buffer
    ''' with either the serial number or the description of the device at that index.
    ''' </summary>
    Private Const FT_LIST_BY_INDEX As Integer = &H40000000
    Private Const FT_OPEN_BY_SERIAL_NUMBER As Integer = 1
    Private Const FT_OPEN_BY_DESCRIPTION As Integer = 2

    Public TotalDevices As Integer
    Public FTDI_Describe As String

    Private ReadOnly StatusNames() As String = {"FT_OK", "FT_INVALID_HANDLE", "FT_DEVICE_NOT_FOUND", "FT_DEVICE_NOT_OPENED",
        "FT_IO_ERROR", "FT_INSUFFICIENT_RESOURCES", "FT_INVALID_PARAMETER", "FT_INVALID_BAUD_RATE"}

    ''' <summary>
    ''' FT_ListDevices is imported twice with different signatures: this one lets the driver write
    ''' the device count into count, and the next passes an index and a byte buffer.
    ''' </summary>
    <DllImport("FTD2XX.DLL", EntryPoint:="FT_ListDevices")>
    Private Function FT_ListNumber(ByRef count As Integer, arg2 As IntPtr, flags As Integer) As Integer
    End Function
    <DllImport("FTD2XX.DLL", EntryPoint:="FT_ListDevices")>
    Private Function FT_ListByIndex(index As IntPtr, <Out> buffer As Byte(), flags As Integer) As Integer
    End Function
    <DllImport("FTD2XX.DLL")>
    Private Function FT_Open(deviceNumber As Integer, ByRef handle As IntPtr) As Integer
    End Function
    <DllImport("FTD2XX.DLL")>
    Private Function FT_Close(handle As IntPtr) As Integer
    End Function
    <DllImport("FTD2XX.DLL")>
    Private Function FT_SetBaudRate(handle As IntPtr, baudRate As Integer) As Integer
    End Function
    <DllImport("FTD2XX.DLL")>
    Private Function FT_SetDataCharacteristics(handle As IntPtr, wordLength As Byte, stopBits As Byte, parity As Byte) As Integer
    End Function
    <DllImport("FTD2XX.DLL")>
    Private Function FT_SetTimeouts(handle As IntPtr, readTimeout As Integer, writeTimeout As Integer) As Integer
    End Function
    <DllImport("FTD2XX.DLL")>
    Private Function FT_Read(handle As IntPtr, <Out> buffer As Byte(), toRead As Integer, ByRef bytesReturned As Integer) As Integer
    End Function
    <DllImport("FTD2XX.DLL")>
    Private Function FT_Write(handle As IntPtr, buffer As Byte(), toWrite As Integer, ByRef bytesWritten As Integer) As Integer
    End Function
    <DllImport("FTD2XX.DLL")>
    Private Function FT_Purge(handle As IntPtr, mask As Integer) As Integer
    End Function
    <DllImport("FTD2XX.DLL", EntryPoint:="FT_GetQueueStatus")>
    Private Function FT_GetQueueStatusNative(handle As IntPtr, ByRef rxBytes As Integer) As Integer
    End Function

    ''' <summary>
    ''' Every public wrapper except FT_GetQueueStatus returns this name in place of the number: 4
    ''' gives "FT_IO_ERROR", and 20 or -1 give "FT_OTHER_ERROR".
    ''' </summary>
    Private Function StatusName(status As Integer) As String
        If status >= 0 AndAlso status < StatusNames.Length Then Return StatusNames(status)
        Return "FT_OTHER_ERROR"
    End Function

    ''' <summary>
    ''' Total is written by the driver and is only meaningful when the result is "FT_OK".
    ''' </summary>
    Public Function GetTotalDevices(ByRef Total As Integer, Flags As EnumListDevices) As String
        Return StatusName(FT_ListNumber(Total, IntPtr.Zero, Flags))
    End Function

    Private Function ListByIndex(DeviceNr As Integer, Flags As Integer, ByRef Text As String) As String
        ' The driver's text ends at the first NUL, so Split keeps only what comes before it: "ABC"
        ' & Chr(0) & leftover bytes gives "ABC". On failure Text keeps its old value.
        Dim buffer(63) As Byte
        Dim status = FT_ListByIndex(New IntPtr(DeviceNr), buffer, FT_LIST_BY_INDEX Or Flags)
        If status = 0 Then Text = System.Text.Encoding.ASCII.GetString(buffer).Split(Chr(0))(0)
        Return StatusName(status)
    End Function

    Public Function GetDescription(DeviceNr As Integer, ByRef Description As String) As String
        Return ListByIndex(DeviceNr, FT_OPEN_BY_DESCRIPTION, Description)
    End Function

    Public Function GetSerialNumber(DeviceNr As Integer, ByRef SerialNumber As String) As String
        Return ListByIndex(DeviceNr, FT_OPEN_BY_SERIAL_NUMBER, SerialNumber)
    End Function

    'Opens the device, sets its baud rate, 8N1 and the read timeout (ms), and closes it again.
    Public Function InitFTDI(DeviceNr As Integer, ReadTimeout As Integer, BaudRate As Integer) As Boolean
        ' Because of AndAlso, the settings stop at the first failing call, but a handle that
        ' opened is still closed; a failed open returns False with nothing to close.
        Dim handle As IntPtr
        If FT_Open(DeviceNr, handle) <> 0 Then Return False
        Dim ok = FT_SetBaudRate(handle, BaudRate) = 0 AndAlso FT_SetDataCharacteristics(handle, 8, 0, 0) = 0 AndAlso
                 FT_SetTimeouts(handle, ReadTimeout, ReadTimeout) = 0
        FT_Close(handle)
        Return ok
    End Function

    Public Function OpenDeviceNr(DeviceNr As Integer, ByRef Handle As Long) As String
        Dim h As IntPtr
        Dim status = FT_Open(DeviceNr, h)
        ' The handle is kept as a Long, and every other wrapper turns it back into an IntPtr; on
        ' failure Handle is left unchanged.
        If status = 0 Then Handle = h.ToInt64
        Return StatusName(status)
    End Function

    'Reads up to Count bytes into the start of Buffer, in place; the rest of Buffer stays as it was.
    Public Function ReadData(Handle As Long, ByRef Buffer As String, Count As Long, ByRef BytesRead As Long) As String
        ' Count sets the array size, so it must fit in an Integer; a Count of 0 gives an empty
        ' array.
        Dim bytes(CInt(Count) - 1) As Byte
        Dim n As Integer
        Dim status = FT_Read(New IntPtr(Handle), bytes, CInt(Count), n)
        BytesRead = n
        If n > 0 Then
            Dim received As New System.Text.StringBuilder
            For index = 0 To n - 1
                received.Append(Chr(bytes(index)))
            Next
            ' For example, Buffer "ABCDEF" with two bytes "xy" read gives "xyCDEF"; if Buffer is
            ' shorter than n, it simply becomes the received text.
            Buffer = received.ToString & Mid(Buffer, n + 1)
            'Monitor
            If CStr(Handle) = lngHandle_terminal AndAlso FrmMain.CheckDataMonitor.Checked Then
                ' Only reads on the handle that matches lngHandle_terminal, with the data monitor
                ' ticked, reach the label.
                FrmMain.LabelDataIn.Text = HexView(received.ToString)
            End If
        End If
        Return StatusName(status)
    End Function

    Public Function SendData(Handle As Long, Data As String) As String
        ' Each character is sent as one byte taken from Asc, so the text must stay within 0 to
        ' 255; an empty Data writes zero bytes. Only the status is returned; the written count is
        ' not checked.
        Dim bytes(Len(Data) - 1) As Byte
        For index = 0 To Len(Data) - 1
            bytes(index) = CByte(Asc(Data(index)))
        Next
        Dim written As Integer
        Return StatusName(FT_Write(New IntPtr(Handle), bytes, bytes.Length, written))
    End Function

    Public Function ClearBuffer(Handle As Long, Mask As EnumPurgeRxTx) As String
        Return StatusName(FT_Purge(New IntPtr(Handle), Mask))
    End Function

    Public Function CloseDevice(Handle As Long) As String
        Return StatusName(FT_Close(New IntPtr(Handle)))
    End Function

    ''' <summary>
    ''' Unlike the other wrappers, this returns the raw status, so callers compare it with 0
    ''' (FT_OK); RxBytes receives the number of bytes waiting to be read.
    ''' </summary>
    Public Function FT_GetQueueStatus(Handle As Long, ByRef RxBytes As Integer) As Integer
        Return FT_GetQueueStatusNative(New IntPtr(Handle), RxBytes)
    End Function

    'Shows a packet as hex bytes, e.g. "01 55 AA".
    Public Function HexView(Packet As String) As String
        Dim hexText As New System.Text.StringBuilder
        For Each c In Packet
            ' PadLeft keeps two digits, so Chr(10) gives "0A" rather than "A"; TrimEnd then drops
            ' the trailing space.
            hexText.Append(Hex(Asc(c)).PadLeft(2, "0"c) & " ")
        Next
        Return hexText.ToString.TrimEnd
    End Function
End Module
