' Drives a USB I/O controller through the FTDI D2XX driver. Connect opens the device by serial
' number and sets up the serial link. It then probes the controller type with a TYPE query and
' builds the matching protocol object, which Disconnect later closes. That protocol object and
' this class share one ClIoCtrlData instance: getters optionally have the protocol query the
' device and then read the cached value, while setters write the cache and then optionally send
' it. Most public calls return 0 or False while not connected. Diagnostic text from any thread is
' appended to a locked buffer, and a low-priority thread hands it to the registered handler every
' 10 ms.
Imports System.Threading
Imports System.Math
Imports System.Runtime.InteropServices

Public Class Cl_IO_ctrl
    Inherits FTDI_direct

    ''' <summary>
    ''' DetectType returns one of these values. Each of the four named controller types selects its
    ''' own protocol class in Connect, while unknown and none make Connect close the device and
    ''' return False.
    ''' </summary>
    Public Enum TypeIoCtrl
        legacy
        USB_IO_211
        USB_IO_301
        USB_IO_411
        unknown     ' could not be detected
        none        ' no value
    End Enum

#Region "Declarations"
    Friend version_text As String = "1.2.0"
    Friend m_reboot_source As String = "??"

    Private Declare Function QueryPerformanceCounter Lib "Kernel32" (ByRef X As Long) As Short
    Private Declare Function QueryPerformanceFrequency Lib "Kernel32" (ByRef X As Long) As Short

    Private Declare Function timeGetTime Lib "winmm.dll" () As Integer

    ''' <summary>
    ''' timeBeginPeriod(1) asks Windows for 1 ms timer resolution while connected, which keeps the
    ''' Thread.Sleep(1) and Sleep(10) polling loops close to their nominal period.
    ''' </summary>
    Private Declare Function timeBeginPeriod Lib "winmm.dll" (ByVal uPeriod As Integer) As Integer
    Private Declare Function timeEndPeriod Lib "winmm.dll" (ByVal uPeriod As Integer) As Integer

    ''' <summary>
    ''' This is -1 before any open, and it is set to 0 when Connect rejects a device whose type
    ''' could not be detected.
    ''' </summary>
    Public m_comm_handle As Integer = -1

    Public stats As New cl_statistics
    Public Properties As IO_Ctrl_properties
    Private m_connected As Boolean = False
    Private m_protocol As cl_base_prot_USB_IO
    ''' <summary>
    ''' Connect sets this from DetectType, and Disconnect leaves it unchanged.
    ''' </summary>
    Private m_controller_type As TypeIoCtrl = TypeIoCtrl.none
#End Region

#Region "Accessible variables"
    Public ReadOnly Property connected() As Boolean
        Get
            Return m_connected
        End Get
    End Property

    Public ReadOnly Property controller_type() As TypeIoCtrl
        Get
            Return m_controller_type

        End Get
    End Property

    Public Property diags_level() As enum_diags_level
        Get
            Return m_diags_level
        End Get
        Set(ByVal value As enum_diags_level)
            m_diags_level = value
        End Set
    End Property

    Public ReadOnly Property ApiVersionText() As String
        Get
            Return version_text
        End Get
    End Property

    Public ReadOnly Property DeviceFwVersionText() As String
        Get
            Return IO_ctrl_data.FwVersionString
        End Get
    End Property

    Public ReadOnly Property RebootSource() As eRebootSource
        Get
            Return IO_ctrl_data.RebootSource
        End Get
    End Property

    Public ReadOnly Property RebootSourceText() As String
        Get
            Return IO_ctrl_data.RebootSource.ToString
        End Get
    End Property

#End Region

    ''' <summary>
    ''' AddDiagText compares these by value (high 0, standard 1, low 2); see the worked example
    ''' there.
    ''' </summary>
    Public Enum enum_diags_level
        high
        standard
        low
    End Enum
    Private m_diags_level As enum_diags_level = enum_diags_level.standard

    Private Const max_diags_lines As Integer = 1000


    ''' <summary>
    ''' The serial numbers returned here are the form Connect expects as i_usb_id.
    ''' </summary>
    Public Function ListCompatibleDevices(ByRef o_serial_nr() As String) As Integer
        Return FTDI_direct.ListCompatibleDevices(M8_USB_ID.USB_IO, o_serial_nr)
    End Function

    Public Function Connect(ByRef i_usb_id As String) As Boolean
        Dim ftStatus As FT_STATUS
        ' Returning before timeBeginPeriod keeps each resolution request paired with exactly one
        ' timeEndPeriod.
        If m_connected = True Then Return False
        ' Paired with timeEndPeriod(1) in Disconnect, or where Connect fails.
        timeBeginPeriod(1)

        Dim ct As TypeIoCtrl
        Dim b() As Byte = System.Text.Encoding.ASCII.GetBytes(i_usb_id)
        ftStatus = FT_OpenEx(b, FT_OPEN_BY_SERIAL_NUMBER, m_comm_handle)
        ' ftStatus is reused by the set-up steps below, so this keeps track of whether a handle
        ' exists that must be closed on failure.
        Dim opened As Boolean = (ftStatus = D2XX_mod.FT_STATUS.FT_OK)

        ' Each set-up step runs only while every earlier step succeeded, so ftStatus ends up
        ' holding the first failure.
        If ftStatus = D2XX_mod.FT_STATUS.FT_OK Then ftStatus = D2XX_mod.FT_Purge(m_comm_handle, D2XX_mod.FT_PURGE_RX Or D2XX_mod.FT_PURGE_TX)
        If ftStatus = D2XX_mod.FT_STATUS.FT_OK Then ftStatus = D2XX_mod.FT_SetTimeouts(m_comm_handle, 100, 100)
        If ftStatus = D2XX_mod.FT_STATUS.FT_OK Then
            ' The latency timer result is overwritten with OK, so a device that rejects a 2 ms
            ' latency still connects.
            ftStatus = D2XX_mod.FT_SetLatencyTimer(m_comm_handle, 2)
            ftStatus = D2XX_mod.FT_STATUS.FT_OK
        End If

        If ftStatus = D2XX_mod.FT_STATUS.FT_OK Then ftStatus = D2XX_mod.FT_SetFlowControl(m_comm_handle, D2XX_mod.FT_FLOW.FT_FLOW_NONE, 0, 0)

        ' In D2XX, this call enables carriage return (13) as both the event character and the
        ' error character.
        If ftStatus = D2XX_mod.FT_STATUS.FT_OK Then ftStatus = D2XX_mod.FT_SetChars(m_comm_handle, 13, 1, 13, 1)
        ' The link is set to 115200 baud, 8 data bits, 1 stop bit and no parity; DetectType may
        ' change the baud rate afterwards.
        If ftStatus = D2XX_mod.FT_STATUS.FT_OK Then ftStatus = D2XX_mod.FT_SetBaudRate(m_comm_handle, 115200)
        If ftStatus = D2XX_mod.FT_STATUS.FT_OK Then ftStatus = D2XX_mod.FT_SetDataCharacteristics(m_comm_handle, D2XX_mod.FT_BITS.FT_BITS_8, D2XX_mod.FT_STOP.FT_STOP_BITS_1, D2XX_mod.FT_PARITY.FT_PARITY_NONE)
        If ftStatus <> D2XX_mod.FT_STATUS.FT_OK Then
            ' A device that opened but could not be set up is closed again, so it stays free.
            If opened Then D2XX_mod.FT_Close(m_comm_handle)
            timeEndPeriod(1)
            Throw New System.ApplicationException("FT_D2xx driver open: error:" & ftStatus.ToString)
        End If

        ' This must be True before DetectType, because ReceiveMessage returns an empty string
        ' while m_connected is False.
        m_connected = True
        ' Disconnect ended the diagnostics thread; a new connection lets it run again.
        m_end_thread_diags = False

        ct = DetectType()
        m_controller_type = ct

        ' Every protocol class is given this object and the shared IO_ctrl_data, so replies and
        ' cached values meet in one place.
        Select Case ct
            Case TypeIoCtrl.legacy
                m_protocol = New Cl_prot_USB_IO_legacy(Me, IO_ctrl_data)
            Case TypeIoCtrl.USB_IO_211
                m_protocol = New Cl_prot_USB_IO_211(Me, IO_ctrl_data)
            Case TypeIoCtrl.USB_IO_301
                m_protocol = New Cl_prot_USB_IO_301(Me, IO_ctrl_data)
            Case TypeIoCtrl.USB_IO_411
                m_protocol = New Cl_prot_USB_IO_411(Me, IO_ctrl_data)
            ' An undetected device is closed and the timer resolution released, and False is
            ' returned instead of the exception thrown for driver failures above.
            Case TypeIoCtrl.unknown, TypeIoCtrl.none
                D2XX_mod.FT_Close(m_comm_handle)
                timeEndPeriod(1)
                m_connected = False
                m_comm_handle = 0
                Return False
        End Select

        m_protocol.getProperties(Properties)
        ' The version text is fetched before FwVersionOlderThan is checked, and the reset source
        ' is only queried on firmware 1.1.0 or newer.
        GetFirmwareVersionText(True)
        If m_protocol.FwVersionOlderThan("1.1.0") = False Then
            m_protocol.SendCommand_ResetSourceGet()
        End If
        ' ClearDiagsText also turns the buffer from Nothing into an empty string, which is what
        ' lets AddDiagText and UpdateDiags start working.
        Thread.Sleep(500)
        ClearDiagsText()
        Return True
    End Function ' Connect

    Public Sub Disconnect()
        Dim ft As FT_STATUS

        If m_connected = False Then Exit Sub

        ' This signals UpdateDiags to leave its loop, then waits in 10 ms steps for it to report
        ' that it stopped; Abort is used only if the thread still shows Running after that.
        m_end_thread_diags = True
        If Not (thread_diags Is Nothing) Then
            Do While m_thread_diags_running
                Thread.Sleep(10)
            Loop

            If thread_diags.ThreadState = ThreadState.Running Then
                thread_diags.Abort()
            End If
        End If ' if not null

        ' The protocol is closed before the FTDI handle it communicates through.
        m_protocol.m_request_close_comm = True
        m_protocol.Close()
        timeEndPeriod(1)


        ft = D2XX_mod.FT_Close(m_comm_handle)

        ' m_connected is cleared whatever FT_Close returned.
        m_connected = False
    End Sub

#Region "Diags"
    Public HandleAddDiagsText As DlHandleAddDiagsText
    Public HandleClearDiagsText As DlHandleClearDiagsText
    Private m_diags_busy As Boolean = False
    Private m_diags_text_buffer As String
    ' The buffer string is replaced on every change, so both sides lock this object instead.
    Private m_diags_lock As New Object
    Private thread_diags As Thread
    ''' <summary>
    ''' UpdateDiags sets this while its loop runs, and Disconnect polls it.
    ''' </summary>
    Private m_thread_diags_running As Boolean = False
    ''' <summary>
    ''' Disconnect sets this and Connect clears it again.
    ''' </summary>
    Private m_end_thread_diags As Boolean = False
    ''' <summary>
    ''' Each call stores the handler and starts a new diags thread. A thread started before Connect
    ''' has cleared the buffer finds it Nothing and ends at once.
    ''' </summary>
    Public Sub RegisterHandlerAddDiagsText(ByVal i_handler As DlHandleAddDiagsText)
        HandleAddDiagsText = i_handler
        thread_diags = New Thread(AddressOf Me.UpdateDiags)
        thread_diags.Name = "M8 IO_Ctrl update diags"
        thread_diags.Priority = ThreadPriority.Lowest
        thread_diags.Start()
    End Sub

    Public Sub RegisterHandlerClearDiagsText(ByVal i_handler As DlHandleClearDiagsText)
        HandleClearDiagsText = i_handler
    End Sub

    ''' <summary>
    ''' Text is dropped until ClearDiagsText has created the buffer.
    ''' </summary>
    Friend Sub AddDiagText(ByRef i_text As String, ByVal i_diags_level As enum_diags_level)
        If m_diags_text_buffer Is Nothing Then Exit Sub
        SyncLock m_diags_lock
            ' Text is kept when its level value is not above the setting. With the default
            ' standard (1), high (0) and standard (1) text is kept and low (2) text is dropped; a
            ' setting of low keeps everything.
            If m_diags_level < i_diags_level Then Exit Sub
            m_diags_text_buffer &= i_text
        End SyncLock
    End Sub

    ''' <summary>
    ''' Thread body. With no handler registered, it empties the buffer and ends. Otherwise, every 10
    ''' ms it passes the whole buffer to the handler and empties it, until m_end_thread_diags is
    ''' set.
    ''' </summary>
    Public Sub UpdateDiags()
        If m_diags_text_buffer Is Nothing Then Exit Sub
        If HandleAddDiagsText Is Nothing Then
            m_diags_text_buffer = ""
            Exit Sub
        End If
        m_thread_diags_running = True
        Do While m_end_thread_diags = False
            Thread.Sleep(10)
            Dim ln As Integer
            SyncLock m_diags_lock
                ln = m_diags_text_buffer.Length
                If ln > 0 Then
                    ' The handler runs while the lock is held, so AddDiagText calls from other
                    ' threads wait for it. Because SyncLock is re-entrant, text the handler itself
                    ' adds on this thread lengthens the buffer, and the length check below keeps
                    ' that remainder for the next pass.
                    HandleAddDiagsText.Invoke(m_diags_text_buffer.Substring(0, ln))
                    If ln < m_diags_text_buffer.Length Then
                        m_diags_text_buffer = m_diags_text_buffer.Substring(ln)
                    Else : m_diags_text_buffer = ""
                    End If
                End If
            End SyncLock
        Loop ' wait until end
        m_thread_diags_running = False

    End Sub

    ''' <summary>
    ''' Resets the buffer to an empty string, creating it on first use, and tells the registered
    ''' handler, if any, to clear its view.
    ''' </summary>
    Friend Sub ClearDiagsText()
        m_diags_text_buffer = ""
        If HandleClearDiagsText Is Nothing Then Exit Sub

        HandleClearDiagsText.Invoke()

    End Sub

#End Region

#Region "Detection of controller type"
    ''' <summary>
    ''' Sends TYPE plus CR up to nine times, three attempts at each of 115200, 460800 and 230400
    ''' baud (switched before attempts 1, 4 and 7). Each attempt passes 250 to ReceiveMessage as the
    ''' timeout for one reply line, and each baud switch adds a 100 ms settling sleep.
    ''' </summary>
    Function DetectType() As TypeIoCtrl
        Dim ftStatus As FT_STATUS
        Dim argout As String
        Dim cmd As String = "TYPE" & vbCr
        ' Three bare carriage returns end any half-typed line on the device. After 100 ms whatever
        ' they provoked is purged, so it is not read as the TYPE reply.
        Dim prompt As String = (vbCr & vbCr & vbCr)
        Dim nBytes As Integer
        For i As Integer = 1 To 9
            Select Case i
                Case 1
                    ftStatus = FT_SetBaudRate(m_comm_handle, 115200)
                    If ftStatus <> FT_STATUS.FT_OK Then
                        ftStatus = FT_STATUS.FT_OK
                    End If
                    ' if failed, not important at this stage 
                    FT_Write(m_comm_handle, prompt, prompt.Length, nBytes)
                    Thread.Sleep(100)
                    FT_Purge(m_comm_handle, FT_PURGE_RX Or FT_PURGE_TX)

                Case 4
                    ftStatus = FT_SetBaudRate(m_comm_handle, 460800)
                    If ftStatus <> FT_STATUS.FT_OK Then
                        ftStatus = FT_STATUS.FT_OK
                    End If
                    ' if failed, not important at this stage 
                    FT_Write(m_comm_handle, prompt, prompt.Length, nBytes)
                    Thread.Sleep(100)
                    FT_Purge(m_comm_handle, FT_PURGE_RX Or FT_PURGE_TX)

                Case 7
                    ftStatus = FT_SetBaudRate(m_comm_handle, 230400)
                    If ftStatus <> FT_STATUS.FT_OK Then
                        ftStatus = FT_STATUS.FT_OK
                    End If
                    ' if failed, not important at this stage 
                    FT_Write(m_comm_handle, prompt, prompt.Length, nBytes)
                    Thread.Sleep(100)
                    FT_Purge(m_comm_handle, FT_PURGE_RX Or FT_PURGE_TX)
            End Select

            ' Write errors are ignored; a failed write simply yields no reply, and the next
            ' attempt follows.
            If ftStatus <> D2XX_mod.FT_STATUS.FT_OK Then ftStatus = D2XX_mod.FT_STATUS.FT_OK
            ftStatus = FT_Write(m_comm_handle, cmd, cmd.Length, nBytes)
            If ftStatus <> D2XX_mod.FT_STATUS.FT_OK Then ftStatus = D2XX_mod.FT_STATUS.FT_OK
            argout = ReceiveMessage(250)
            If argout <> "" Then
                ' Legacy firmware is recognised by its unknown-command reply to TYPE. Any other
                ' non-empty reply matches no case, and the loop tries again.
                Select Case argout
                    Case "?CMD:TYPE"
                        Return TypeIoCtrl.legacy
                    Case "TYPE=1024_02"
                        Return TypeIoCtrl.USB_IO_211
                    Case "TYPE=IO301"
                        Return TypeIoCtrl.USB_IO_301
                    Case "TYPE=IO411"
                        Return TypeIoCtrl.USB_IO_411
                End Select
            End If
        Next
        Return TypeIoCtrl.unknown
    End Function

    ''' <summary>
    ''' Reads one byte per queue poll and collects characters until CR or LF, then returns the text
    ''' before the terminator. On timeout it returns an empty string, so an unterminated partial
    ''' line is discarded. A reply that starts with CR or LF also returns empty, which DetectType
    ''' treats as no answer.
    ''' </summary>
    Function ReceiveMessage(ByVal i_timeout As Integer) As String
        Dim ftStatus As FT_STATUS
        Dim argout As String
        Dim ar() As Byte
        Dim nByte As Integer
        Dim TimeOutTimer As New cl_timeout_timer

        ReceiveMessage = ""

        If m_connected = False Then Exit Function
        TimeOutTimer.StartMs(i_timeout)

        Do While TimeOutTimer.Timeout = False
            ftStatus = FT_GetQueueStatus(m_comm_handle, nByte)
            If nByte > 0 Then
                ' A four-byte array receives one byte per read; the other three stay zero, so only
                ' the first decoded character is used below.
                ar = New Byte(3) {}
                ftStatus = FT_Read(m_comm_handle, ar, 1, nByte)

                For i As Integer = 0 To ar.Length - 1
                    ' A 255 byte is logged at standard level. ASCII decoding turns it into '?',
                    ' which is still appended to the reply.
                    If ar(i) = 255 Then
                        AddDiagText("found error! : " & New String(System.Text.Encoding.ASCII.GetChars(ar)) & vbCrLf, enum_diags_level.standard)
                    End If
                Next

                argout = New String(System.Text.Encoding.ASCII.GetChars(ar))
                If argout.Substring(0, 1) = vbCr Or argout.Substring(0, 1) = vbLf Then Return ReceiveMessage
                ReceiveMessage &= argout.Substring(0, 1)
            Else
                ' Sleeps between polls of an empty queue, relying on the 1 ms timer resolution
                ' requested in Connect.
                Thread.Sleep(1)
            End If

        Loop
        ReceiveMessage = ""

    End Function
#End Region

#Region "Generic commands"
    Function RetreiveAllData(ByVal i_also_settings As Boolean) As Boolean
        If m_connected = False Then Return False
        ' Returns True when the protocol command returns non-zero.
        Return (m_protocol.SendCommand_RetreiveAllData(i_also_settings) <> 0)
    End Function

    ''' <summary>
    ''' Gives NoData for firmware older than 1.1.0, the same version gate Connect uses. Otherwise it
    ''' returns the cached reboot source, refreshed first when i_synchronise_to_device is True.
    ''' </summary>
    Public Overridable Function ResetSourceGet(ByVal i_synchronise_to_device As Boolean) As eRebootSource
        If m_connected = False Then Return eRebootSource.NoData
        If m_protocol.FwVersionOlderThan("1.1.0") Then Return eRebootSource.NoData
        If i_synchronise_to_device Then m_protocol.SendCommand_ResetSourceGet()
        Return IO_ctrl_data.RebootSource
    End Function

    Public Overridable Function ResetSourceClear() As Boolean
        If m_connected = False Then Return False
        If m_protocol.SendCommand_ResetSourceClear() = 0 Then Return False
        Return True
    End Function

    Public Function GetFirmwareVersionText(ByVal i_synchronise_to_device As Boolean) As String
        If m_connected = False Then Return ""
        If i_synchronise_to_device Then m_protocol.SendCommand_GetFirmwareVersionText()
        Return IO_ctrl_data.FwVersionString

    End Function

#End Region

#Region "Digital Input control"

    ''' <summary>
    ''' Connect hands this instance to the protocol object, and every getter below reads its answer
    ''' from here after the optional device command.
    ''' </summary>
    Private IO_ctrl_data As New ClIoCtrlData
    Public Function GetDigInputBank(ByVal i_bank_nr As Integer, ByVal i_synchronise_to_device As Boolean) As Byte
        If m_connected = False Then Return 0
        ' Waits in 1 ms steps until the dig_input_bank array exists and returns no earlier.
        Do Until IO_ctrl_data.dig_input_bank IsNot Nothing
            Thread.Sleep(1)
        Loop
        If i_synchronise_to_device Then m_protocol.SendCommand_GetDigInputs()
        Return IO_ctrl_data.dig_input_bank(i_bank_nr)
    End Function

    Public Function GetDigInput(ByVal i_bank_nr As Integer, ByVal i_input_nr As Integer, ByVal i_synchronise_to_device As Boolean) As Byte
        Dim ip As Byte
        If m_connected = False Then Return False
        ip = GetDigInputBank(i_bank_nr, i_synchronise_to_device)
        ' For example, bank byte &H05 and input 2 give &H05 And &H04 = &H04, which is non-zero, so
        ' the result is 1.
        If ip And (1 << i_input_nr) Then
            Return 1
        Else : Return 0
        End If
    End Function

    ''' <summary>
    ''' The mask is stored in the cache before the connection check, so it is kept even while
    ''' disconnected. The result is 1 only when synchronising and the protocol call returns True,
    ''' and 0 in every other case.
    ''' </summary>
    Public Function SetNotifyDigInputBank(ByVal i_bank_nr As Integer, ByVal i_data As Byte, ByVal i_synchronise_to_device As Boolean) As Byte
        Do Until IO_ctrl_data.dig_input_notify IsNot Nothing
            Thread.Sleep(1)
        Loop

        IO_ctrl_data.dig_input_notify(i_bank_nr) = i_data
        If m_connected = False Then Return False
        If i_synchronise_to_device Then
            If m_protocol.SendCommand_SetDigInputNotify() Then Return 1
            Return 0
        End If
    End Function

    ''' <summary>
    ''' Each input has a slot at bank × 8 + input, so bank 1 input 3 uses slot 11. An invalid bank,
    ''' an input outside 0..7, or a change type other than to_on, to_off or any_change returns False
    ''' before anything is enabled.
    ''' </summary>
    Public Function SetHandlerDigInputNotifyChange(ByVal i_bank_nr As Integer, ByVal i_input_nr As Integer, _
                                                   ByVal i_change_type As eInputChange, ByVal handler As InputChangeEvent) As Boolean

        Dim nr As Integer
        If i_bank_nr < 0 Or i_bank_nr >= IO_ctrl_data.dig_input_bank.Length Then Return False
        If i_input_nr < 0 Or i_input_nr > 7 Then Return False
        nr = i_bank_nr * 8 + i_input_nr
        Select Case i_change_type
            Case eInputChange.to_on, eInputChange.to_off, eInputChange.any_change
                IO_ctrl_data.event_input_change(nr).change_type = i_change_type
            Case Else : Return False
        End Select
        IO_ctrl_data.event_input_change(nr).enabled = True
        IO_ctrl_data.event_input_change(nr).handler = handler
        Return True
    End Function

    ''' <summary>
    ''' Replaces any earlier handler for changes on any input, enables it, and always returns True.
    ''' </summary>
    Public Function SetHandlerDigInputNotifyChange(ByVal handler As AnyInputChangeEvent) As Boolean
        IO_ctrl_data.event_any_dig_input_change.enabled = True
        IO_ctrl_data.event_any_dig_input_change.handler = handler
        Return True

    End Function

    ''' <summary>
    ''' i_input_nr And &amp;H7 keeps the bit in 0..7, so input 9 addresses bit 1. The whole updated
    ''' bank mask then goes through SetNotifyDigInputBank.
    ''' </summary>
    Public Function SetNotifyDigInput(ByVal i_bank_nr As Integer, ByVal i_input_nr As Integer, ByVal i_on_off As Byte, ByVal i_synchronise_to_device As Boolean) As Byte
        If i_on_off Then
            IO_ctrl_data.dig_input_notify(i_bank_nr) = IO_ctrl_data.dig_input_notify(i_bank_nr) Or (1 << (i_input_nr And &H7))
        Else
            IO_ctrl_data.dig_input_notify(i_bank_nr) = IO_ctrl_data.dig_input_notify(i_bank_nr) And Not (1 << (i_input_nr And &H7))
        End If
        Return SetNotifyDigInputBank(i_bank_nr, IO_ctrl_data.dig_input_notify(i_bank_nr), i_synchronise_to_device)

    End Function

#Region "Digital outputs"
    ''' <summary>
    ''' Returns the cached output byte; the False returned when disconnected becomes 0.
    ''' </summary>
    Public Function GetDigOutputBank(ByVal i_bank_nr As Integer, ByVal i_synchronise_to_device As Boolean) As Byte
        If m_connected = False Then Return False
        If i_synchronise_to_device Then m_protocol.SendCommand_GetDigOutputs()
        Return IO_ctrl_data.dig_output_bank(i_bank_nr)
    End Function

    Public Function GetDigOutput(ByVal i_bank_nr As Integer, ByVal i_output_nr As Integer, ByVal i_synchronise_to_device As Boolean) As Byte
        Dim op As Byte
        If m_connected = False Then Return False
        op = GetDigOutputBank(i_bank_nr, i_synchronise_to_device)
        If op And (1 << i_output_nr) Then
            Return 1
        Else : Return 0
        End If
    End Function

    ''' <summary>
    ''' Writes the cache and, when synchronising, sends the outputs. The function returns no
    ''' explicit value and so always yields 0.
    ''' </summary>
    Public Function SetDigOutputBank(ByVal i_bank_nr As Integer, ByVal i_bank As Byte, ByVal i_synchronise_to_device As Boolean) As Byte
        If m_connected = False Then Return False
        IO_ctrl_data.dig_output_bank(i_bank_nr) = i_bank
        If i_synchronise_to_device Then m_protocol.SendCommand_SetDigOutputs()
    End Function

    ''' <summary>
    ''' For example, bank &amp;H0F with output 1 cleared gives &amp;H0F And Not &amp;H02 = &amp;H0D,
    ''' which SetDigOutputBank stores again and optionally sends.
    ''' </summary>
    Public Function SetDigOutput(ByVal i_bank_nr As Integer, ByVal i_output_nr As Integer, ByVal i_output As Byte, ByVal i_synchronise_to_device As Boolean) As Byte
        If m_connected = False Then Return False
        If i_output Then
            IO_ctrl_data.dig_output_bank(i_bank_nr) = IO_ctrl_data.dig_output_bank(i_bank_nr) Or (1 << (i_output_nr And &H7))
        Else
            IO_ctrl_data.dig_output_bank(i_bank_nr) = IO_ctrl_data.dig_output_bank(i_bank_nr) And Not (1 << (i_output_nr And &H7))
        End If
        SetDigOutputBank(i_bank_nr, IO_ctrl_data.dig_output_bank(i_bank_nr), i_synchronise_to_device)
    End Function

#End Region
#End Region

#Region "Counters"
    Public Function SetCounterNotifyDigInputs(ByVal i_counter_nr As Integer, ByVal i_on_off As Integer, ByVal i_synchronise_to_device As Boolean) As Byte
        If m_connected = False Then Return False
        ' CByte throws an OverflowException when i_on_off is outside 0..255.
        IO_ctrl_data.counter(i_counter_nr).notify_dig_in_enable = CByte(i_on_off)
        If i_synchronise_to_device Then
            m_protocol.SendCommand_SetCounterNotifyDigInputs(i_counter_nr)
        End If
    End Function

    ''' <summary>
    ''' Stores both the compare value and the notify mode in the counter entry before optionally
    ''' sending them for that one counter.
    ''' </summary>
    Public Function SetCounterNotifyValue(ByVal i_counter_nr As Integer, ByVal i_notify As eNotifyValue, _
                                          ByVal i_counter_value As Integer, ByVal i_synchronise_to_device As Boolean) As Byte
        If m_connected = False Then Return False
        IO_ctrl_data.counter(i_counter_nr).notify_value = i_counter_value
        IO_ctrl_data.counter(i_counter_nr).notify_value_enable = i_notify
        If i_synchronise_to_device Then
            m_protocol.SendCommand_SetCounterNotifyValue(i_counter_nr)
        End If
    End Function

    ''' <summary>
    ''' Reads only the cache under a lock on the counter array, with no connection check.
    ''' </summary>
    Public Function GetCounterNotifyValue(ByVal i_counter_nr As Integer) As Integer
        SyncLock IO_ctrl_data.counter
            Return IO_ctrl_data.counter(i_counter_nr).notify_value
        End SyncLock

    End Function

    ''' <summary>
    ''' The bound is checked against event_timer_value, not the counter array.
    ''' </summary>
    Public Function SetHandlerCounterNotifyValue(ByVal i_counter_nr As Integer, ByVal handler As TimerValueEvent) As Boolean
        If i_counter_nr < 0 Or i_counter_nr >= IO_ctrl_data.event_timer_value.Length Then Return False
        IO_ctrl_data.event_timer_value(i_counter_nr).enabled = True
        IO_ctrl_data.event_timer_value(i_counter_nr).handler = handler
        Return True
    End Function

    ''' <summary>
    ''' A disconnected controller also gives 0, the same as a counter that reads zero.
    ''' </summary>
    Public Function GetCounterValue(ByVal i_counter_nr As Integer, ByVal i_synchronise_to_device As Boolean) As Integer
        If m_connected = False Then Return False
        If i_synchronise_to_device Then

            m_protocol.SendCommand_GetCounterValue(i_counter_nr)
        End If

        Return IO_ctrl_data.counter(i_counter_nr).value
    End Function

    ''' <summary>
    ''' Returns the protocol result only when synchronising; otherwise it yields 0 after updating
    ''' the cache.
    ''' </summary>
    Public Function SetCounterValue(ByVal i_counter_nr As Integer, ByVal i_value As Integer, _
                                    ByVal i_synchronise_to_device As Boolean) As Integer
        If m_connected = False Then Return False
        IO_ctrl_data.counter(i_counter_nr).value = i_value
        If i_synchronise_to_device Then
            Return m_protocol.SendCommand_SetCounterValue(i_counter_nr)
        End If
    End Function

#End Region

#Region "Pulse generator"
    ''' <summary>
    ''' Passes straight to the protocol without touching the cache here, and returns 0 when
    ''' disconnected.
    ''' </summary>
    Public Function ConfigurePulse(ByVal i_pulse_nr As Integer, _
                                       ByVal i_output_bank As Integer, _
                                       ByVal i_output_nr As Integer, _
                                       ByVal i_is_falling_edge As Integer, _
                                       ByVal i_delay_ms As Integer, _
                                       ByVal i_length_ms As Integer) As Integer
        If m_connected = False Then Return False
        Return m_protocol.SendCommand_SetPulseSettings(i_pulse_nr, i_output_bank, i_output_nr, _
                                                       i_is_falling_edge, i_delay_ms, i_length_ms)
    End Function

    Public Function FirePulse(ByVal i_pulse_nr As Integer) As Integer
        If m_connected = False Then Return False
        Return m_protocol.SendCommand_FirePulse(i_pulse_nr)
    End Function

    Public Function SetFirePulseOnCounterCompare(ByVal i_counter_nr As Integer, _
                                       ByVal i_enabled As Integer, _
                                       ByVal i_pulse_nr As Integer) As Integer
        If m_connected = False Then Return False
        Return m_protocol.SendCommand_SetFirePulseOnCounterCompare(i_counter_nr, i_enabled, i_pulse_nr)
    End Function


#End Region

#Region "Miscellaneous"
    ''' <summary>
    ''' Returns the cached samples_per_second, refreshed first when synchronising, or 0 when
    ''' disconnected.
    ''' </summary>
    Public Function GetSampleSpeed(ByVal i_synchronise_to_device As Boolean) As Integer
        If m_connected = False Then Return False
        If i_synchronise_to_device Then m_protocol.SendCommand_GetSampleSpeed()
        Return IO_ctrl_data.samples_per_second

    End Function
#End Region


End Class
