' Stand-in for FTDI's D2XX driver module, the declarations that IOctrl calls to reach a USB
' device. There is no driver and no USB device here: this module lists a bench of five simulated
' devices (SimDevice and SimBoard in SimBoard.vb) and carries bytes between the host and them as
' the driver would. It holds only the members that IOctrl calls.
Public Module D2XX_mod

    Public Enum FT_STATUS
        FT_OK
        FT_INVALID_HANDLE
        FT_DEVICE_NOT_FOUND
        FT_DEVICE_NOT_OPENED
    End Enum

    Public Enum FT_BITS
        FT_BITS_5 = 5
        FT_BITS_6 = 6
        FT_BITS_7 = 7
        FT_BITS_8 = 8
    End Enum

    Public Enum FT_STOP
        FT_STOP_BITS_1
        FT_STOP_BITS_1_5
        FT_STOP_BITS_2
    End Enum

    Public Enum FT_PARITY
        FT_PARITY_NONE
        FT_PARITY_ODD
        FT_PARITY_EVEN
        FT_PARITY_MARK
    End Enum

    Public Enum FT_FLOW
        FT_FLOW_NONE
    End Enum

    ' FTDI_direct clears the receive buffer with 1, the transmit buffer with 2 and both with 3.
    Public Const FT_PURGE_RX As Integer = 1
    Public Const FT_PURGE_TX As Integer = 2
    ' FTDI_direct.Open passes 1 to open a device by its serial number.
    Public Const FT_OPEN_BY_SERIAL_NUMBER As Integer = 1

    Public Structure StrSerialString
        Public text As String
    End Structure

    Public Structure StrDescriptionString
        Public text As String
    End Structure

    Public Structure StrDeviceInfoNode
        Public ID As Integer
        Public SerialNumber As String
        Public Description As String
    End Structure

    ' The bench: four USB-IO boards, one of each model and the 411 first, and an FTDI device of
    ' another id (an AVR programmer) that answers nothing. The legacy board does not know TYPE.
    Private ReadOnly m_devices() As SimDevice = {
        New SimBoard("IO411A01", "TYPE=IO411"),
        New SimBoard("IO301A01", "TYPE=IO301"),
        New SimDevice(&H403E1C3, "AVR00001", "AVR programmer"),
        New SimBoard("IO211A01", "TYPE=1024_02"),
        New SimBoard("IOLEGA01", Nothing)}
    ' Open handles; a handle number is never given out twice.
    Private ReadOnly m_open As New Dictionary(Of Integer, SimDevice)
    Private m_last_handle As Integer = 0

    Public Function FT_CreateDeviceInfoList(ByRef lngNumDevs As Integer) As FT_STATUS
        lngNumDevs = m_devices.Length
        Return FT_STATUS.FT_OK
    End Function

    Public Function FT_Open(ByVal intDeviceNumber As Integer, ByRef lngHandle As Integer) As FT_STATUS
        If intDeviceNumber < 0 Or intDeviceNumber >= m_devices.Length Then Return FT_STATUS.FT_DEVICE_NOT_FOUND
        Return OpenDevice(m_devices(intDeviceNumber), lngHandle)
    End Function

    Public Function FT_OpenEx(ByVal pvArg1() As Byte, ByVal lngFlags As Integer, ByRef lngHandle As Integer) As FT_STATUS
        Dim serial As String = System.Text.Encoding.ASCII.GetString(pvArg1)
        If lngFlags = FT_OPEN_BY_SERIAL_NUMBER Then
            For Each dev As SimDevice In m_devices
                If dev.info.SerialNumber = serial Then Return OpenDevice(dev, lngHandle)
            Next
        End If
        Return FT_STATUS.FT_DEVICE_NOT_FOUND
    End Function

    ' A device can be open through one handle at a time.
    Private Function OpenDevice(ByVal i_device As SimDevice, ByRef o_handle As Integer) As FT_STATUS
        SyncLock m_open
            If m_open.ContainsValue(i_device) Then Return FT_STATUS.FT_DEVICE_NOT_OPENED
            m_last_handle += 1
            m_open.Add(m_last_handle, i_device)
            o_handle = m_last_handle
        End SyncLock
        Return FT_STATUS.FT_OK
    End Function

    ''' <summary>
    ''' The device open under i_handle, or Nothing.
    ''' </summary>
    Private Function Device(ByVal i_handle As Integer) As SimDevice
        Dim dev As SimDevice = Nothing
        SyncLock m_open
            m_open.TryGetValue(i_handle, dev)
        End SyncLock
        Return dev
    End Function

    Private Function HandleStatus(ByVal i_handle As Integer) As FT_STATUS
        If Device(i_handle) Is Nothing Then Return FT_STATUS.FT_INVALID_HANDLE
        Return FT_STATUS.FT_OK
    End Function

    Public Function FT_Close(ByVal lngHandle As Integer) As FT_STATUS
        SyncLock m_open
            If Not m_open.Remove(lngHandle) Then Return FT_STATUS.FT_INVALID_HANDLE
        End SyncLock
        Return FT_STATUS.FT_OK
    End Function

    Public Function FT_GetDeviceInfo(ByVal lngHandle As Integer, ByRef lngFT_Type As Integer, ByRef lngID As Integer, _
                                     ByRef pucSerialNumber As StrSerialString, ByRef pucDescription As StrDescriptionString, _
                                     ByRef lngLocId As Integer) As FT_STATUS
        Dim dev As SimDevice = Device(lngHandle)
        If dev Is Nothing Then Return FT_STATUS.FT_INVALID_HANDLE
        lngID = dev.info.ID
        pucSerialNumber.text = dev.info.SerialNumber
        pucDescription.text = dev.info.Description
        Return FT_STATUS.FT_OK
    End Function

    ' Each character of lpszBuffer is one byte on the wire.
    Public Function FT_Write(ByVal lngHandle As Integer, ByVal lpszBuffer As String, ByVal lngBufferSize As Integer, ByRef lngBytesWritten As Integer) As FT_STATUS
        Dim dev As SimDevice = Device(lngHandle)
        lngBytesWritten = 0
        If dev Is Nothing Then Return FT_STATUS.FT_INVALID_HANDLE
        dev.Receive(lpszBuffer.Substring(0, lngBufferSize))
        lngBytesWritten = lngBufferSize
        Return FT_STATUS.FT_OK
    End Function

    Public Function FT_GetQueueStatus(ByVal lngHandle As Integer, ByRef lngRxBytes As Integer) As FT_STATUS
        Dim dev As SimDevice = Device(lngHandle)
        lngRxBytes = 0
        If dev Is Nothing Then Return FT_STATUS.FT_INVALID_HANDLE
        lngRxBytes = dev.BytesToHost()
        Return FT_STATUS.FT_OK
    End Function

    ''' <summary>
    ''' Returns at once with the bytes that are queued, at most lngBufferSize.
    ''' </summary>
    Public Function FT_Read(ByVal lngHandle As Integer, ByVal lpvBuffer() As Byte, ByVal lngBufferSize As Integer, ByRef lngBytesReturned As Integer) As FT_STATUS
        Dim dev As SimDevice = Device(lngHandle)
        lngBytesReturned = 0
        If dev Is Nothing Then Return FT_STATUS.FT_INVALID_HANDLE
        lngBytesReturned = dev.Read(lpvBuffer, lngBufferSize)
        Return FT_STATUS.FT_OK
    End Function

    Public Function FT_Purge(ByVal lngHandle As Integer, ByVal lngMask As Integer) As FT_STATUS
        Dim dev As SimDevice = Device(lngHandle)
        If dev Is Nothing Then Return FT_STATUS.FT_INVALID_HANDLE
        dev.Purge(lngMask)
        Return FT_STATUS.FT_OK
    End Function

    ' The simulated devices answer at any line setting, so these only check the handle.
    Public Function FT_ResetDevice(ByVal lngHandle As Integer) As FT_STATUS
        Return HandleStatus(lngHandle)
    End Function

    Public Function FT_SetBaudRate(ByVal lngHandle As Integer, ByVal lngBaudRate As Integer) As FT_STATUS
        Return HandleStatus(lngHandle)
    End Function

    Public Function FT_SetDataCharacteristics(ByVal lngHandle As Integer, ByVal byWordLength As FT_BITS, ByVal byStopBits As FT_STOP, ByVal byParity As FT_PARITY) As FT_STATUS
        Return HandleStatus(lngHandle)
    End Function

    Public Function FT_SetFlowControl(ByVal lngHandle As Integer, ByVal intFlowControl As FT_FLOW, ByVal byXonChar As Byte, ByVal byXoffChar As Byte) As FT_STATUS
        Return HandleStatus(lngHandle)
    End Function

    Public Function FT_SetTimeouts(ByVal lngHandle As Integer, ByVal lngReadTimeout As Integer, ByVal lngWriteTimeout As Integer) As FT_STATUS
        Return HandleStatus(lngHandle)
    End Function

    Public Function FT_SetLatencyTimer(ByVal lngHandle As Integer, ByVal ucTimer As Byte) As FT_STATUS
        Return HandleStatus(lngHandle)
    End Function

    Public Function FT_SetChars(ByVal lngHandle As Integer, ByVal byEventChar As Byte, ByVal byEventCharEnabled As Byte, _
                                ByVal byErrorChar As Byte, ByVal byErrorCharEnabled As Byte) As FT_STATUS
        Return HandleStatus(lngHandle)
    End Function

    Public Function FT_SetDtr(ByVal lngHandle As Integer) As FT_STATUS
        Return SetModemLine(lngHandle, True, True)
    End Function

    Public Function FT_ClrDtr(ByVal lngHandle As Integer) As FT_STATUS
        Return SetModemLine(lngHandle, True, False)
    End Function

    Public Function FT_SetRts(ByVal lngHandle As Integer) As FT_STATUS
        Return SetModemLine(lngHandle, False, True)
    End Function

    Public Function FT_ClrRts(ByVal lngHandle As Integer) As FT_STATUS
        Return SetModemLine(lngHandle, False, False)
    End Function

    Private Function SetModemLine(ByVal i_handle As Integer, ByVal i_is_dtr As Boolean, ByVal i_on As Boolean) As FT_STATUS
        Dim dev As SimDevice = Device(i_handle)
        If dev Is Nothing Then Return FT_STATUS.FT_INVALID_HANDLE
        If i_is_dtr Then dev.dtr = i_on Else dev.rts = i_on
        Return FT_STATUS.FT_OK
    End Function

    ''' <summary>
    ''' Every device has a loopback plug: CTS (16) follows RTS and DSR (32) follows DTR.
    ''' </summary>
    Public Function FT_GetModemStatus(ByVal lngHandle As Integer, ByRef lngModemStatus As Long) As FT_STATUS
        Dim dev As SimDevice = Device(lngHandle)
        If dev Is Nothing Then Return FT_STATUS.FT_INVALID_HANDLE
        lngModemStatus = If(dev.rts, 16, 0) Or If(dev.dtr, 32, 0)
        Return FT_STATUS.FT_OK
    End Function

End Module
