Imports D2XX_mod
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Threading
Public Class FTDI_direct

#Region " Định nghĩa Class Exception "

    ' Lớp Exception chuyên biệt cho việc báo các lỗi trong truyền nhận dữ liệu
    Public Class CIOChannelException
        Inherits ApplicationException
        Sub New(ByVal Message As String)
            MyBase.New(Message)
        End Sub
        Sub New(ByVal Message As String, ByVal InnerException As Exception)
            MyBase.New(Message, InnerException)
        End Sub
    End Class

    ' Lớp Exception chuyên biệt cho việc báo hiệu sự kiện Timout trong truyền nhận dữ liệu
    Public Class IOTimeoutException
        Inherits CIOChannelException
        Sub New(ByVal Message As String)
            MyBase.New(Message)
        End Sub
        Sub New(ByVal Message As String, ByVal InnerException As Exception)
            MyBase.New(Message, InnerException)
        End Sub
    End Class

#End Region

#Region " Private Fields "

    ''' <summary>
    ''' -1 means no device is open. IsOpen, Close, Dtr, Rts, the Clear*Buffer methods and Read all
    ''' test for this value, so Close must put it back to -1.
    ''' </summary>
    Private ft_handle As Integer = -1
    Private miPort As Integer = -1
    Private miSerial As String = ""

    ''' <summary>
    ''' The timeouts are in milliseconds for Read, which converts them to ticks. Write instead uses
    ''' miWriteTimeout as a number of retries: the default 30 gives 31 attempts.
    ''' </summary>
    Private miReadTimeout As Integer = 30, miWriteTimeout As Integer = 30, miBaudRate As Integer = 9600
    Private miParity As FT_PARITY = FT_PARITY.FT_PARITY_NONE
    Private miStopBit As FT_STOP = FT_STOP.FT_STOP_BITS_1
    Private miDataBit As FT_BITS = FT_BITS.FT_BITS_8
    Private miFlowControlSettings As FT_FLOW = FT_FLOW.FT_FLOW_NONE
    ''' <summary>
    ''' Read uses miReceiveBufferSize when it is asked for 0 bytes.
    ''' </summary>
    Private miReceiveBufferSize As Integer = 256, miSendBufferSize As Integer = 128
    Private miIniFilePath As String = ""

    Private mabtRxBuf() As Byte   ' Inputstream
    Private meMode As Mode        ' Working mode (overlapped or non-overlapped)

    Private mbWaitOnRead As Boolean
    Private mbWaitOnWrite As Boolean
    Private mbWriteErr As Boolean

    Private muOverlapped, muOverlappedW, muOverlappedE As OVERLAPPED
    Private mabtTmpTxBuf() As Byte
    Private moThreadTx, moThreadRx As Thread
    Private miTmpBytes2Read As Integer
    Private meMask As EventMasks

    ' Information of FTDI devices available
    Private m_device_info() As StrDeviceInfoNode
    Public mfr_id As Integer, dev_id As Integer

#End Region

#Region " Public Events "

    ' Các sự kiện cho phép ứng dụng khách đăng ký nhận thông báo bất đồng bộ
    Public Event DataReceived As DataReceivedEventHandler
    Public Event TxCompleted As TxCompletedEventHandler
    Public Event CommEvent As CommEventEventHandler

#End Region

#Region " Public Method & Property "

    ' Số serial USB của thiết bị
    Public Property USB_Serial () As String
        Get
            Return miSerial
        End Get
        Set (ByVal Value As String)
            miSerial = Value
        End Set
    End Property

    Public Property BaudRate() As Integer
        Get
            Return miBaudRate
        End Get
        Set(ByVal Value As Integer)
            ' The value is stored whatever the driver returns. Open sends miBaudRate again, so a
            ' rate set before Open still takes effect.
            Dim st As FT_STATUS = FT_SetBaudRate(ft_handle, Value)
            miBaudRate = Value
        End Set
    End Property

    Public Property ReceiveBufferSize() As Integer
        Get
            ' The getter always returns -1, not the stored size.
            ReceiveBufferSize = -1
        End Get
        Set(ByVal Value As Integer)
            ' Clamped to 0..256, for example 300 becomes 256 and -5 becomes 0.
            If (Value > 256) Then
                miReceiveBufferSize = 256
            ElseIf (Value < 0) Then
                miReceiveBufferSize = 0
            Else
                miReceiveBufferSize = Value
            End If
        End Set
    End Property

    Public Property SendBufferSize() As Integer
        Get
            SendBufferSize = -1
        End Get
        Set(ByVal Value As Integer)
            ' Values above 256 are stored as 128 and negatives as 0. Anything from 0 to 256 is
            ' kept as given.
            If (Value > 256) Then
                miSendBufferSize = 128
            ElseIf (Value < 0) Then
                miSendBufferSize = 0
            Else
                miSendBufferSize = Value
            End If
        End Set
    End Property

    Public Property DataBit() As Integer
        Get
            Select Case (miDataBit)
                Case FT_BITS.FT_BITS_5 : Return 5
                Case FT_BITS.FT_BITS_6 : Return 6
                Case FT_BITS.FT_BITS_7 : Return 7
                Case FT_BITS.FT_BITS_8 : Return 8
            End Select
        End Get
        Set(ByVal Value As Integer)
            ' Values other than 5 to 8 leave the current data bits unchanged. All three
            ' characteristics are still sent to the driver again.
            Select Case (Value)
                Case 5 : miDataBit = FT_BITS.FT_BITS_5
                Case 6 : miDataBit = FT_BITS.FT_BITS_6
                Case 7 : miDataBit = FT_BITS.FT_BITS_7
                Case 8 : miDataBit = FT_BITS.FT_BITS_8
            End Select
            ' Data bits, stop bits and parity are set together in one driver call, so every setter
            ' passes all three current values.
            Dim st As FT_STATUS = FT_SetDataCharacteristics(ft_handle, miDataBit, miStopBit, miParity)
        End Set
    End Property

    Public Enum DataParity As Integer
        Parity_None
        Pariti_Odd
        Parity_Even
        Parity_Mark
    End Enum

    Public Property Parity() As DataParity
        Get
            Select Case (miParity)
                Case FT_PARITY.FT_PARITY_EVEN : Return DataParity.Parity_Even
                Case FT_PARITY.FT_PARITY_MARK : Return DataParity.Parity_Mark
                Case FT_PARITY.FT_PARITY_NONE : Return DataParity.Parity_None
                Case FT_PARITY.FT_PARITY_ODD : Return DataParity.Pariti_Odd
            End Select
        End Get
        Set(ByVal Value As DataParity)
            Select Case (Value)
                Case DataParity.Parity_Even : miParity = FT_PARITY.FT_PARITY_EVEN
                Case DataParity.Parity_Mark : miParity = FT_PARITY.FT_PARITY_MARK
                Case DataParity.Parity_None : miParity = FT_PARITY.FT_PARITY_NONE
                Case DataParity.Pariti_Odd : miParity = FT_PARITY.FT_PARITY_ODD
            End Select
            Dim st As FT_STATUS = FT_SetDataCharacteristics(ft_handle, miDataBit, miStopBit, miParity)
        End Set
    End Property

    Public Enum DataStopBit As Integer
        StopBit_1 = 1
        StopBit_2 = 2
    End Enum

    Public Property StopBit() As DataStopBit
        Get
            ' 1.5 stop bits have no DataStopBit member. In that case the getter returns 0.
            Select Case (miStopBit)
                Case FT_STOP.FT_STOP_BITS_1 : Return DataStopBit.StopBit_1
                Case FT_STOP.FT_STOP_BITS_2 : Return DataStopBit.StopBit_2
                Case FT_STOP.FT_STOP_BITS_1_5
            End Select
            Dim st As FT_STATUS = FT_SetDataCharacteristics(ft_handle, miDataBit, miStopBit, miParity)
        End Get
        Set(ByVal Value As DataStopBit)
            Select Case (Value)
                Case DataStopBit.StopBit_1 : miStopBit = FT_STOP.FT_STOP_BITS_1
                Case DataStopBit.StopBit_2 : miStopBit = FT_STOP.FT_STOP_BITS_2
            End Select
            Dim st As FT_STATUS = FT_SetDataCharacteristics(ft_handle, miDataBit, miStopBit, miParity)
        End Set
    End Property

    ''' <summary>
    ''' The setter does nothing while no device is open, and the driver status is not checked.
    ''' </summary>
    Public WriteOnly Property Dtr() As Boolean
        Set (ByVal Value As Boolean)
            If ft_handle <> -1 Then
                If Value Then
                    Dim st As FT_STATUS = FT_SetDtr(ft_handle)
                Else
                    Dim st As FT_STATUS = FT_ClrDtr(ft_handle)
                End If
            End If
        End Set
    End Property

    Public WriteOnly Property Rts() As Boolean
        Set (ByVal Value As Boolean)
            If ft_handle <> -1 Then
                If Value Then
                    Dim st As FT_STATUS = FT_SetRts(ft_handle)
                Else
                    Dim st As FT_STATUS = FT_ClrRts(ft_handle)
                End If
            End If
        End Set
    End Property

    ' Inputstream
    Public Overridable ReadOnly Property InputStream() As Byte()
        Get
            Return mabtRxBuf
        End Get
    End Property

    ' Inputstream (chuỗi)
    Public Overridable ReadOnly Property InputStreamString() As String
        Get
            Dim enc As ASCIIEncoding = New ASCIIEncoding
            Return enc.GetString(Me.InputStream)
        End Get
    End Property

    ' IsOpen property
    Public ReadOnly Property IsOpen() As Boolean
        Get
            Return (ft_handle <> -1)
        End Get
    End Property

    ' Trạng thái hiện tại của modem
    Public ReadOnly Property ModemStatus() As ModemStatusBits
        Get
            ' Throws when no device is open or when the driver cannot read the modem status.
            If (ft_handle = -1) Then _
                Throw New ApplicationException("Please initialize and open port before using this method")
            Dim st As FT_STATUS
            Dim mstatus As Long
            st = FT_GetModemStatus(ft_handle, mstatus)
            If (st <> FT_STATUS.FT_OK) Then _
                Throw New ApplicationException("Unable to get modem status")
            Return CType(mstatus, ModemStatusBits)
        End Get
    End Property

    ' Thuộc tính này cho biết Chỉ số của FT Character Device sẽ được mở
    Public Property Port() As Integer
        Get
            ' Open rejects a call only when Port is -1 and the serial is also empty. The device
            ' itself is opened by serial number, so Port alone does not select a device.
            Return miPort
        End Get
        Set(ByVal Value As Integer)
            miPort = Value
        End Set
    End Property

    ' Dùng thiết lập thời gian phát hiện Timout cho việc nhận dữ liệu
    Public Overridable Property ReadTimeout () As Integer
        Get
            Return miReadTimeout
        End Get
        Set(ByVal Value As Integer)
            ' Both timeouts are sent to the driver together, so each setter passes the other's
            ' current value too.
            miReadTimeout = Value
            Dim st As FT_STATUS = FT_SetTimeouts(ft_handle, miReadTimeout, miWriteTimeout)
        End Set
    End Property

    ' Dùng thiết lập thời gian phát hiện Timout cho việc truyền dữ liệu
    Public Overridable Property WriteTimeout () As Integer
        Get
            Return miWriteTimeout
        End Get
        Set(ByVal Value As Integer)
            miWriteTimeout = Value
            Dim st As FT_STATUS = FT_SetTimeouts(ft_handle, miReadTimeout, miWriteTimeout)
        End Set
    End Property

    ' Chế độ làm việc (overlapped, hay non-overlapped)
    Public Enum Mode As Integer ' FT_SetTimeouts does not actually set timeouts in Overlapped mode. Timeouts are used only in Non-Overlapped mode.
        NonOverlapped = 0
        Overlapped = 1
    End Enum

    ''' <summary>
    ''' This selects the Read and Write path. Overlapped returns at once with what is queued, while
    ''' NonOverlapped polls until the timeout.
    ''' </summary>
    Public Overridable Property WorkingMode () As Mode
        Get
            Return meMode
        End Get
        Set(ByVal Value As Mode)
            meMode = Value
        End Set
    End Property

    Public Overridable WriteOnly Property PathForPortMappings () As String
        Set(ByVal Value As String)
            miIniFilePath = Value
        End Set
    End Property

    Private Enum PurgeBuffers
        RXAbort = 2
        RXClear = 8
        TxAbort = 1
        TxClear = 4
    End Enum

    ' Các hằng số với giá trị được sử dụng để thiết lập dữ liệu
    Private Const PURGE_RXABORT As Int32 = 2
    Private Const PURGE_RXCLEAR As Int32 = 8
    Private Const PURGE_TXABORT As Int32 = 1
    Private Const PURGE_TXCLEAR As Int32 = 4
    Private Const GENERIC_READ As Int32 = &H80000000
    Private Const GENERIC_WRITE As Int32 = &H40000000
    Private Const OPEN_EXISTING As Int32 = 3
    Private Const INVALID_HANDLE_VALUE As Int32 = -1

    Private Const IO_BUFFER_SIZE As Int32 = 1024
    Private Const FILE_FLAG_OVERLAPPED As Int32 = &H40000000
    Private Const ERROR_IO_PENDING As Int32 = 997
    Private Const WAIT_OBJECT_0 As Int32 = 0
    Private Const ERROR_IO_INCOMPLETE As Int32 = 996
    Private Const WAIT_TIMEOUT As Int32 = &H102

    ''' <summary>
    ''' &amp;HFFFFFFFF as an Int32 is -1.
    ''' </summary>
    Private Const INFINITE As Int32 = &HFFFFFFFF

#End Region

#Region " Private Nested Types "

    ' Struct COMMTIMEOUTS dùng để lưu trữ dữ liệu về thời gian chờ đợi trong nhận/truyền dữ liệu
    <StructLayout(LayoutKind.Sequential, Pack:=1)> _
    Private Structure COMMTIMEOUTS
        Public ReadIntervalTimeout As Int32
        Public ReadTotalTimeoutMultiplier As Int32
        Public ReadTotalTimeoutConstant As Int32
        Public WriteTotalTimeoutMultiplier As Int32
        Public WriteTotalTimeoutConstant As Int32
    End Structure

    ' Struct OVERLAPPED dùng để xử lí bất đồng bộ
    <StructLayout(LayoutKind.Sequential, Pack:=1)> _
    Public Structure OVERLAPPED
        Public Internal As Int32
        Public InternalHigh As Int32
        Public Offset As Int32
        Public OffsetHigh As Int32
        Public hEvent As Int32
    End Structure

    ' Cần phải là DCB dùng để thiết lập các Settings khi kết nối
    <StructLayout(LayoutKind.Sequential, Pack:=1)> _
    Private Structure DCB
        Public DCBlength As Int32 ' Sizeof (DCB).
        Public BaudRate As Int32 ' baudrate thiết lập.
        Public Bits1 As Int32 ' xem struct COMM.vb
        Public wReserved As Int16 ' không được sử dụng, phải là đối số 0
        Public XonLim As Int16 ' Transmit XON threshold.
        Public XoffLim As Int16 ' Transmit XOFF threshold.
        Public ByteSize As Byte ' Số bit trên bytes đã truyền và nhận.
        Public Parity As Byte ' Phương pháp độ chẵn lẻ.
        Public StopBits As Byte ' Hằng số cho biết cần phải dùng 1, 1.5 hoặc 2 bit dừng.
        Public XonChar As Byte ' Kí tự XON
        Public XoffChar As Byte ' Kí tự XOFF
        Public ErrorChar As Byte ' Kí tự dùng thay thế các kí tự nhận trên một trường hợp xảy ra lỗi
        Public EofChar As Byte ' Kí tự đã nhận thông báo cho một dữ liệu (hoàn thành).
        Public EvtChar As Byte ' Kí tự đã nhận thông báo đến sự kiện.
        Public wReserved2 As Int16 ' Không được sử dụng, phải là đối số 0.
    End Structure

    ' Struct COMMCONFIG dùng để thiết lập đồng bộ dự liệu
    <StructLayout(LayoutKind.Sequential, Pack:=1)> _
    Private Structure COMMCONFIG
        Public dwSize As Int32
        Public wVersion As Int16
        Public wReserved As Int16
        Public dcbx As DCB
        Public dwProviderSubType As Int32
        Public dwProviderOffset As Int32
        Public dwProviderSize As Int32
        Public wcProviderData As Byte
    End Structure

    ''' <summary>
    ''' Each flag is a separate bit so masks can be combined, for example RxChar Or TxBufferEmpty =
    ''' 5.
    ''' </summary>
    <FlagsAttribute()> _
    Public Enum EventMasks As Integer
        RxChar = 1
        RXFlag = 2
        TxBufferEmpty = 4
        ClearToSend = 8
        DataSetReady = 16
        ReceiveLine = 32
        [Break] = 64
        StatusError = 128
        Ring = 256
    End Enum

    ' Struct thiết lập trạng thái modem đã xác nhận hiển thị một dữ liệu ứng dụng
    Private Enum Lines As Integer
        SetRts = 3
        ClearRts = 4
        SetDtr = 5
        ClearDtr = 6
        ResetDev = 7
        SetBreak = 8
        ClearBreak = 9
    End Enum

    ''' <summary>
    ''' Bits 4 to 7 of the modem status. With CTS and DSR both on, the value is 16 + 32 = 48.
    ''' </summary>
    <FlagsAttribute()> _
    Public Enum ModemStatusBits As Integer
        ClearToSendOn = 16
        DataSetReadyOn = 32
        RingIndicatorOn = 64
        CarrierDetect = 128
    End Enum
#End Region

    ' Listing FTDI devices connected to the system
    Public Shared Function ListCompatibleDevices(ByRef i_USB_ID As String, ByRef o_serial_nr() As String) As Integer
        Dim ftHandleTemp As Integer
        Dim ID As Integer, Type As Integer, LocId As Integer
        Dim ret_status As FT_STATUS, serialString As StrSerialString, descriptionString As StrDescriptionString
        Dim device_id As String
        Dim num_compatible_devices As Integer = 0
        Dim num_devices As Integer
        ret_status = FT_CreateDeviceInfoList(num_devices)
        ' The upper bound is num_devices, so the array has one more slot than there are devices.
        ' Slots past the returned count stay Nothing, and with no devices the result is 0.
        ReDim o_serial_nr(num_devices)

        For i As Integer = 0 To num_devices - 1
            ' A device that cannot be opened by index is skipped and not counted.
            ret_status = FT_Open(i, ftHandleTemp)
            If (ret_status = FT_STATUS.FT_OK) Then
                ' The driver writes the serial and description into these fixed 16- and
                ' 64-character buffers.
                serialString.text = (New [String](Chr(0), 16))
                descriptionString.text = (New [String](Chr(0), 64))
                ret_status = FT_GetDeviceInfo(ftHandleTemp, Type, ID, serialString, descriptionString, LocId)
                If (ret_status = FT_STATUS.FT_OK) Then
                    ' Hex gives uppercase digits without leading zeros, so i_USB_ID must use the
                    ' same form. For example, ID &H403E1C2 gives "403E1C2".
                    device_id = Hex(ID)
                    If (i_USB_ID = device_id) Then
                        o_serial_nr(num_compatible_devices) = serialString.text
                        num_compatible_devices += 1
                    End If
                End If
                ' Each device is closed after the query so that Open can open it by serial number
                ' later.
                Dim st As FT_STATUS = FT_Close(ftHandleTemp)
            End If
        Next i
        Return (num_compatible_devices)
    End Function

    ' Kiểm tra trạng thái hiện tại của một modem được kết nối trên thiết bị ngoại vi (như dịch chuyển dữ liệu, RTS, DTR, Ring, ...)
    Public Function CheckLineStatus (ByVal Line As IO_Ctrl.FTDI_direct.ModemStatusBits) As Boolean
        ' Returns True if any bit in Line is set. It throws like ModemStatus when no device is
        ' open.
        Return (Convert.ToBoolean(Me.ModemStatus And Line))
    End Function

    ' Xóa bộ đệm đầu vào của serial class
    Public Sub ClearInputBuffer()
        ' Returns silently when no device is open.
        If (ft_handle = -1) Then Return
        Dim st As FT_STATUS = FT_Purge(ft_handle, FT_PURGE_RX)
    End Sub

    ' Xóa serial class output buffer
    Public Sub ClearOutputBuffer()
        If (ft_handle = -1) Then Return
        Dim st As FT_STATUS = FT_Purge(ft_handle, FT_PURGE_TX)
    End Sub

    ' Description: Close the connection to a USB-IO module and free IO_Ctrl object
    Public Sub Close()
        If (ft_handle <> -1) Then
            Dim st As FT_STATUS = FT_Close(ft_handle)
            ft_handle = -1
        End If
    End Sub

    ' Mở kết nối tới thiết bị và thiết lập các đối số
    Public Sub Open()
        Dim lpFT_DEVICE_CHARDeviceString() As Byte 'char*
        ' The serial is sent to the driver as ASCII bytes, and the device is opened by serial
        ' number.
        lpFT_DEVICE_CHARDeviceString = System.Text.Encoding.ASCII.GetBytes(miSerial)
        Dim ft_status As FT_STATUS
        ' Throw exception nếu kết nối không thể mở
        If (miPort = -1 And miSerial = "") Then _
            Throw New ApplicationException("COM Port not defined, " + _
                "use Port property to set it before invoking InitPort")


        ft_status = FT_OpenEx(lpFT_DEVICE_CHARDeviceString, FT_OPEN_BY_SERIAL_NUMBER, ft_handle)
        If ft_status = FT_STATUS.FT_OK Then
            ' Only the FT_OpenEx result is kept in ft_status. The setup calls below do not update
            ' it, so the exception at the end is raised only when opening fails.
            FT_ResetDevice(ft_handle)
        End If
        If ft_status = FT_STATUS.FT_OK Then
            ' Both directions are purged after the reset, as ClearInputBuffer and ClearOutputBuffer
            ' do one each.
            FT_Purge(ft_handle, FT_PURGE_RX Or FT_PURGE_TX)
        End If

        If ft_status = FT_STATUS.FT_OK Then
            ' The settings come from the stored fields, so values given to the properties before
            ' Open are applied here.
            FT_SetBaudRate(ft_handle, miBaudRate)
        End If
        If ft_status = FT_STATUS.FT_OK Then
            FT_SetDataCharacteristics(ft_handle, miDataBit, miStopBit, miParity)
        End If
        If ft_status = FT_STATUS.FT_OK Then
            FT_SetFlowControl(ft_handle, miFlowControlSettings, 0, 0)
        End If
        If ft_status = FT_STATUS.FT_OK Then
            FT_SetTimeouts(ft_handle, miReadTimeout, miWriteTimeout)
        End If
        If (ft_status <> FT_STATUS.FT_OK) Then
            Throw New ApplicationException("FT_D2xx driver open: error:" & ft_status.ToString)
        End If
    End Sub

#Region " Truyền / nhận dữ liệu "

    ' Hàm nhận dữ liệu
    Public Function Read(ByVal Bytes2Read As Integer, ByRef o_data() As Byte, Optional ByRef o_diags As String = Nothing) As Integer
        Dim BytesRead As Integer = 0
        Dim event_status As Integer

        ' 0 means "up to ReceiveBufferSize bytes", which is 256 by default.
        If (Bytes2Read = 0) Then Bytes2Read = miReceiveBufferSize
        If (ft_handle = -1) Then Throw New ApplicationException("Please initialize and open port before using this method")

        If (meMode = Mode.Overlapped) Then
            FT_GetQueueStatus(ft_handle, event_status)
            ' Only bytes already queued are read, capped at Bytes2Read, without waiting. The
            ' result is 0 when the queue is empty.
            If (event_status > Bytes2Read) Then event_status = Bytes2Read

            If (event_status > 0) Then
                ' The array bound is event_status, so the array has one slot more than is read.
                ' For example, 5 queued bytes give 6 slots and a return of 5. Use the return value
                ' as the count.
                ReDim o_data(event_status)
                FT_Read(ft_handle, o_data, event_status, BytesRead)
            End If
        Else
            ' A tick is 100 ns, so there are 10,000 per millisecond. For example, 30 ms gives
            ' 300,000 ticks.
            Dim stopTime As Long = DateTime.Now.Ticks + (miReadTimeout * 10000)
            ' The loop polls about every millisecond until Bytes2Read bytes are queued. If
            ' ReadTimeout is 0 or less, the loop never runs and nothing is read.
            While DateTime.Now.Ticks < stopTime
                FT_GetQueueStatus(ft_handle, event_status)
                If (event_status < Bytes2Read) Then
                    System.Threading.Thread.Sleep(1)
                Else
                    If (event_status > Bytes2Read) Then
                        event_status = Bytes2Read
                    End If
                    Exit While
                End If
            End While
            ' After a timeout, whatever was queued at the last poll is read, which may be fewer
            ' bytes than asked. With nothing queued, o_data is left as it was.
            If (event_status > 0) Then
                ReDim o_data(event_status)
                FT_Read(ft_handle, o_data, event_status, BytesRead)
            End If
        End If
        Return BytesRead
    End Function


    ' Hàm gửi dữ liệu
    Public Overloads Function Write(ByVal o_data As String) As Integer
        ' Characters outside ASCII are sent as '?'.
        Dim enc As ASCIIEncoding = New ASCIIEncoding
        Return Write(enc.GetBytes(o_data))
    End Function

    ' Hàm gửi dữ liệu
    Public Overloads Function Write(ByRef Buffer() As Byte) As Integer
        Dim ft_status As FT_STATUS
        Dim bytesWritten As Integer

        ' The FT_Write call used here takes a string, so each byte becomes the character of the
        ' same code (Latin-1), which the driver sends as that byte again.
        Dim enc As Encoding = Encoding.GetEncoding("iso-8859-1")
        Dim str2Send As String = enc.GetString(Buffer)
        Dim count As Integer
        Dim sent As Integer = 0

        ' Returns 0 without sending anything when no device is open.
        If (ft_handle = -1) Then Return 0
        If (meMode = Mode.Overlapped) Then
            ft_status = FT_Write(ft_handle, str2Send, str2Send.Length, bytesWritten)
            sent = bytesWritten
        Else
            ' Attempts are counted, not timed, and follow each other with no delay between them.
            For count = 0 To Me.miWriteTimeout
                ft_status = FT_Write(ft_handle, str2Send, str2Send.Length, bytesWritten)
                sent += bytesWritten
                If sent >= Buffer.Length Then Exit For
                ' Only the part the driver has not yet accepted is sent on the next attempt.
                str2Send = str2Send.Substring(bytesWritten)
            Next
        End If
        ' The number of bytes the driver accepted.
        Return sent
    End Function

#End Region

#Region " Sự kiện & Giao thức "

    ' Xác định sự kiện sẽ được gọi sau khi tất cả dữ liệu được nhân và không còn ở trạng thái giá đợi trong Inputstream
    Public Delegate Sub DataReceivedEventHandler(ByVal Source As FTDI_direct, ByVal DataBuffer() As Byte, ByVal cnt As Integer)

    ' Xác định sự kiện sẽ được gọi sau khi tất cả các dữ liệu nhận được, một hàng đợi hoàn thành
    Public Delegate Sub TxCompletedEventHandler(ByVal Source As FTDI_direct)

    ' Xác định sự kiện CommEvent được gọi sau khi quá trình truyền nhận sự kiện bắt đầu và mặt nạ của sự kiện sẽ được thiết lập
    Public Delegate Sub CommEventEventHandler(ByVal Source As FTDI_direct, ByVal Mask As EventMasks)

#End Region

End Class
