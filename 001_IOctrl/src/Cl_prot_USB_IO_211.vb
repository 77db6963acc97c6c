''' <summary>
''' Implements the device protocol for an IO controller with one digital input bank, one digital
''' output bank, two 2-byte counters and three pulse generators, all kept in the shared io_ctrl_data
''' object. The constructor sizes io_ctrl_data's arrays from these counts and clears every event
''' subscription. HandleMessage takes each text line from the device, strips the "!" event marker,
''' routes it by prefix into io_ctrl_data, and runs subscribed handlers only for events. Each
''' SendCommand_ method follows the same order: claim a wait handle carrying the expected reply
''' text, post the command, wait, release the handle, and return 1 if the wait succeeded and 0 if
''' not.
''' </summary>
Public Class Cl_prot_USB_IO_211
    Inherits cl_base_prot_USB_IO

#Region "Constructors"

    ''' <summary>
    ''' Sets the bank, counter and pulse counts first, because every array allocation below is sized
    ''' from them.
    ''' </summary>
    Public Sub New(ByRef i_my_base As Cl_IO_ctrl, ByRef i_io_ctrl_data As ClIoCtrlData)
        MyBase.New(i_my_base, i_io_ctrl_data)
        nr_dig_in_banks = 1
        nr_dig_out_banks = 1
        nr_counters = 2
        nr_pulses = 3

        ' VB array bounds are upper indices, so with one bank each of these arrays holds exactly
        ' one byte.
        io_ctrl_data.dig_input_bank = New Byte(nr_dig_in_banks - 1) {}
        io_ctrl_data.dig_input_notify = New Byte(nr_dig_in_banks - 1) {}
        io_ctrl_data.dig_output_bank = New Byte(nr_dig_out_banks - 1) {}
        ReDim io_ctrl_data.counter(nr_counters - 1)
        ' Two bytes per counter means every counter value in a command or reply is nr_bytes * 2 =
        ' 4 hex digits.
        io_ctrl_data.counter(0).nr_bytes = 2
        io_ctrl_data.counter(1).nr_bytes = 2

        ' One timer-event slot per counter, indexed by the counter number that
        ' HandleCounterMessage parses from "CTn".
        ReDim io_ctrl_data.event_timer_value(nr_counters - 1)
        Dim index As Integer
        For index = 0 To nr_counters - 1
            io_ctrl_data.event_timer_value(index).enabled = False
            io_ctrl_data.event_timer_value(index).handler = Nothing
        Next
        ' One input-change slot per input bit, so one bank gives 8 slots, indices 0 to 7.
        ReDim io_ctrl_data.event_input_change(nr_dig_in_banks * 8 - 1)
        For index = 0 To nr_dig_in_banks * 8 - 1
            io_ctrl_data.event_input_change(index).enabled = False
            io_ctrl_data.event_input_change(index).handler = Nothing
        Next
        io_ctrl_data.event_any_dig_input_change.enabled = False
        io_ctrl_data.event_any_dig_input_change.handler = Nothing


    End Sub

#End Region

#Region "Message interpretation"


    ''' <summary>
    ''' Reports literal counts rather than the fields set in the constructor, so both places must be
    ''' changed together.
    ''' </summary>
    Public Overrides Sub getProperties(ByRef oProps As IO_Ctrl_properties)
        oProps.nr_dig_in_banks = 1
        oProps.nr_dig_out_banks = 1
        oProps.nr_counters = 2
        oProps.nr_pulses = 3
    End Sub

    'Handle message from device and fire events
    Public Overrides Function HandleMessage(ByVal i_msg As String) As Boolean
        ' These arrays are filled by HandleTimeStamps only for event messages and then passed to
        ' HandlerDigInputChange.
        Dim is_event As Boolean = False
        Dim timeStamps(nr_counters - 1) As Integer
        Dim timeStampFound(nr_counters - 1) As Boolean

        'Is the message an error?
        If (i_msg.IndexOf(Chr(&HFF)) = 0) Then
            ' Processing continues after logging. The error text matches no prefix below, so it is
            ' logged again as an unknown response and the function returns False.
            my_base.AddDiagText("found error! : " & i_msg & vbNewLine, Cl_IO_ctrl.enum_diags_level.standard)
        End If

        'Is the message an event?
        If (i_msg.IndexOf("!") = 0) Then
            my_base.AddDiagText("is event" & vbNewLine, Cl_IO_ctrl.enum_diags_level.low)
            is_event = True
            ' Removing the marker lets events and solicited replies share one prefix chain, so
            ' "!DI=05" is handled as "DI=05" with is_event set.
            i_msg = i_msg.Substring(1)
            HandleTimeStamps(i_msg, timeStamps, timeStampFound)
        End If


        ' An empty line, such as a bare "!", matches no branch and is accepted with True.
        If i_msg = "" Then
        ElseIf (i_msg.IndexOf("VER=") = 0) Then
            ' Everything after "VER=" is stored unchanged.
            io_ctrl_data.FwVersionString = i_msg.Substring(4, i_msg.Length - 4)
        ElseIf (i_msg.IndexOf("RESSRC=") = 0) Then
            ' The digits after the '=' are the reset source bits in hex; text that is not hex,
            ' such as the CLR reply, gives 0 and so Clr.
            Dim iData As Integer
            ' If TryParse fails, iData is left at 0 and the reason becomes Clr.
            Integer.TryParse(i_msg.Substring("RESSRC=".Length), Globalization.NumberStyles.HexNumber, Nothing, iData)
            ' The lowest set bit wins. For example, 0x06 has bits 2 and 4 set and gives
            ' ResetButton. A value with none of the six low bits set, such as 0x40, gives NoData.
            If iData And 1 Then
                io_ctrl_data.RebootSource = eRebootSource.PwrOn
            ElseIf iData And 2 Then
                io_ctrl_data.RebootSource = eRebootSource.ResetButton
            ElseIf iData And 4 Then
                io_ctrl_data.RebootSource = eRebootSource.PowerDip
            ElseIf iData And 8 Then
                io_ctrl_data.RebootSource = eRebootSource.WatchDog
            ElseIf iData And 16 Then
                io_ctrl_data.RebootSource = eRebootSource.JTAG
            ElseIf iData And 32 Then
                io_ctrl_data.RebootSource = eRebootSource.User
            ElseIf iData = 0 Then
                io_ctrl_data.RebootSource = eRebootSource.Clr
            Else
                io_ctrl_data.RebootSource = eRebootSource.NoData

            End If

            'Digital input
        ElseIf (i_msg.IndexOf("DI=") = 0) Then
            ' A solicited reply only updates the stored input byte. The input-change handlers run
            ' only when the line arrived as an event.
            If (DecodeHexDataToByteArray(i_msg.Substring("DI=".Length), io_ctrl_data.dig_input_bank, nr_dig_in_banks) = True) Then
                If (is_event) Then
                    io_ctrl_data.HandlerDigInputChange(timeStamps, timeStampFound)
                End If
            Else
                ' The expected pattern shows two hex digits per input bank, e.g. "DI=xx".
                my_base.AddDiagText("error: expected: DI=" & New String("x"c, nr_dig_in_banks * 2) & ", got: " & i_msg & vbNewLine, Cl_IO_ctrl.enum_diags_level.standard)
            End If
            'Digital input notify
        ElseIf (i_msg.IndexOf("DIN=") = 0) Then
            If (DecodeHexDataToByteArray(i_msg.Substring("DIN=".Length), io_ctrl_data.dig_input_notify, nr_dig_in_banks) = True) Then
            Else
                my_base.AddDiagText("error: expected: DIN=" & New String("x"c, nr_dig_in_banks * 2) & ", got: " & i_msg & vbNewLine, Cl_IO_ctrl.enum_diags_level.standard)
            End If
            'Digital output
        ElseIf (i_msg.IndexOf("DO=") = 0) Then
            If (DecodeHexDataToByteArray(i_msg.Substring("DO=".Length), io_ctrl_data.dig_output_bank, nr_dig_out_banks) = True) Then
            Else
                my_base.AddDiagText("error: expected: DO=" & New String("x"c, nr_dig_in_banks * 2) & ", got: " & i_msg & vbNewLine, Cl_IO_ctrl.enum_diags_level.standard)
            End If
            'Counter value
        ElseIf (i_msg.IndexOf("CT") = 0) Then
            ' The result is ignored. An unrecognised CT line is logged inside
            ' HandleCounterMessage, but HandleMessage still returns True.
            If (HandleCounterMessage(i_msg.Substring("CT".Length), is_event) <> 0) Then

            End If
            'Sample speed
        ElseIf (i_msg.IndexOf("RS=") = 0) Then
            ' Val reads leading decimal digits, so text that does not start with a number stores
            ' 0.
            io_ctrl_data.samples_per_second = Val(i_msg.Substring("RS=".Length))

            'Start/stop pulse
        ElseIf (i_msg.IndexOf("PULSE") = 0) Then
        Else
            ' Only lines that match no known prefix make HandleMessage return False.
            my_base.AddDiagText("unknown response: " & i_msg & vbNewLine, Cl_IO_ctrl.enum_diags_level.standard)
            Return False

        End If
        Return True
    End Function
    ''' <summary>
    ''' Receives the text after "CT". Its first character is the counter number, read by Val, and
    ''' the rest selects the sub-reply. For example, "1=00FF" stores 0x00FF in counter 1. Returns 0
    ''' for an unrecognised sub-reply and 1 otherwise.
    ''' </summary>
    Public Function HandleCounterMessage(ByVal i_msg As String, ByVal i_is_event As Boolean) As Integer

        Dim counter_nr As Integer = Val(i_msg.Substring(0, 1))
        i_msg = i_msg.Substring(1)
        If (i_msg.IndexOf("=") = 0) Then
            ' Counter values are written while holding a lock on the counter array, the same lock
            ' object used when the notify value is written.
            SyncLock (io_ctrl_data.counter)
                DecodeHexDataToInt(i_msg.Substring("=".Length), io_ctrl_data.counter(counter_nr).value, io_ctrl_data.counter(counter_nr).nr_bytes * 2)
            End SyncLock
            ' The timer handler runs only for events, and only if the slot is enabled and has a
            ' handler. It receives the counter number and the newly stored value after the lock is
            ' released.
            If (i_is_event) Then
                If (io_ctrl_data.event_timer_value(counter_nr).enabled = True AndAlso io_ctrl_data.event_timer_value(counter_nr).handler IsNot Nothing) Then
                    io_ctrl_data.event_timer_value(counter_nr).handler.Invoke(counter_nr, io_ctrl_data.counter(counter_nr).value)
                End If
            End If
        ElseIf (i_msg.IndexOf("NV=") = 0) Then
            ' "D" turns value notification off. Any other text is decoded as the 4-digit notify
            ' value and the mode becomes value.
            If (i_msg.Substring("NV=".Length) = "D") Then
                io_ctrl_data.counter(counter_nr).notify_value_enable = eNotifyValue.off
            Else
                SyncLock (io_ctrl_data.counter)
                    DecodeHexDataToInt(i_msg.Substring("NV=".Length), io_ctrl_data.counter(counter_nr).notify_value, io_ctrl_data.counter(counter_nr).nr_bytes * 2)
                    io_ctrl_data.counter(counter_nr).notify_value_enable = eNotifyValue.value
                End SyncLock
            End If
        ElseIf (i_msg.IndexOf("NEDI=") = 0) Then
            ' Only the exact text "0" disables input notification. Any other text enables it.
            If (i_msg.Substring("NEDI=".Length) = "0") Then
                io_ctrl_data.counter(counter_nr).notify_dig_in_enable = 0
            Else
                io_ctrl_data.counter(counter_nr).notify_dig_in_enable = 1
            End If
        ElseIf (i_msg.IndexOf("NP=") <> 0) Then
            ' "NP=" replies fall through to return 1 without changing state. Every other unmatched
            ' sub-reply is logged and returns 0.
            my_base.AddDiagText("CT unknown response: " & i_msg & vbNewLine, Cl_IO_ctrl.enum_diags_level.standard)
            Return 0
        End If
        Return 1

    End Function


#End Region


#Region "Command senders for driver"

    'Get firmware version
    Public Overrides Function SendCommand_GetFirmwareVersionText() As Integer
        Dim my_wait_handle As ClWaitItem = Nothing
        ' Five asterisks are placed where the version text goes, because its content is not known
        ' in advance.
        ClaimWaitHandle(my_wait_handle, "VER=" & New String("*"c, 5))
        PostCommand("VER")
        If WaitReply(my_wait_handle) Then
            SendCommand_GetFirmwareVersionText = 1
        Else
            SendCommand_GetFirmwareVersionText = 0
        End If
        my_wait_handle.Release()
    End Function


    'Get all info again, including all dig inp/out and counters, but not settings
    Public Overrides Function SendCommand_RetreiveAllData(ByVal i_also_settings As Boolean) As Integer

        ' All reads are concatenated into one post, separated by carriage returns. One expected
        ' reply per command is added to the same wait handle, so success requires WaitReply to
        ' succeed for the whole batch.
        Dim the_command As String = ""

        Dim I As Integer
        Dim my_wait_handle As ClWaitItem = Nothing
        ClaimWaitHandle(my_wait_handle)

        the_command &= "DIG" & Chr(13)
        my_wait_handle.AddReplyText("DI=" & New String("*"c, 2 * nr_dig_in_banks))
        the_command &= "DOG" & Chr(13)
        my_wait_handle.AddReplyText("DO=" & New String("*"c, 2 * nr_dig_out_banks))
        the_command &= "RS" & Chr(13)
        my_wait_handle.AddReplyText("RS=" & New String("*"c, 5))

        ' With two counters this adds "CT0G" and "CT1G" and expects "CT0=" and "CT1=" each
        ' followed by 4 unknown digits.
        For I = 0 To io_ctrl_data.counter.Length - 1
            the_command &= "CT" & I.ToString & "G" & Chr(13)
            my_wait_handle.AddReplyText("CT" & I.ToString & "=" & New String("*"c, io_ctrl_data.counter(I).nr_bytes * 2))

        Next
        PostCommand(the_command)
        If WaitReply(my_wait_handle) Then
            SendCommand_RetreiveAllData = 1
        Else
            SendCommand_RetreiveAllData = 0
        End If
        my_wait_handle.Release()
    End Function


    'Get the current digital inputs
    Public Overrides Function SendCommand_GetDigInputs() As Integer
        Dim my_wait_handle As ClWaitItem = Nothing
        ' The reply pattern length follows the bank count: 2 characters per input bank.
        ClaimWaitHandle(my_wait_handle, "DI=" & New String("*"c, 2 * nr_dig_in_banks))
        PostCommand("DIG")
        If WaitReply(my_wait_handle) Then
            SendCommand_GetDigInputs = 1
        Else
            SendCommand_GetDigInputs = 0
        End If
        my_wait_handle.Release()
    End Function

    'Set when dig inputs will cause event
    Public Overrides Function SendCommand_SetDigInputNotify() As Integer
        Dim my_wait_handle As ClWaitItem = Nothing
        ' The expected reply echoes the exact hex text of the notify mask being sent, not
        ' asterisks, so the device must confirm the same mask.
        ClaimWaitHandle(my_wait_handle, "DIN=" & FromByteArrayToHexString(io_ctrl_data.dig_input_notify, nr_dig_in_banks))
        PostCommand("DIN" & FromByteArrayToHexString(io_ctrl_data.dig_input_notify, nr_dig_in_banks))
        If WaitReply(my_wait_handle) Then
            SendCommand_SetDigInputNotify = 1
        Else
            SendCommand_SetDigInputNotify = 0
        End If
        my_wait_handle.Release()
    End Function

    'get the current digital outputs
    Public Overrides Function SendCommand_GetDigOutputs() As Integer
        Dim my_wait_handle As ClWaitItem = Nothing
        ' Unlike SendCommand_SetDigOutputs, the output value is unknown here, so the reply uses
        ' asterisks.
        ClaimWaitHandle(my_wait_handle, "DO=" & New String("*"c, 2 * nr_dig_out_banks))
        PostCommand("DOG")
        If WaitReply(my_wait_handle) Then
            SendCommand_GetDigOutputs = 1
        Else
            SendCommand_GetDigOutputs = 0
        End If
        my_wait_handle.Release()
    End Function

    'Set the current digital outputs
    Public Overrides Function SendCommand_SetDigOutputs() As Integer
        Dim my_wait_handle As ClWaitItem = Nothing
        ' The command is "DOA" followed by the output hex, and the reply must echo that same hex
        ' after "DO=".
        ClaimWaitHandle(my_wait_handle, "DO=" & FromByteArrayToHexString(io_ctrl_data.dig_output_bank, nr_dig_out_banks))
        PostCommand("DOA" & FromByteArrayToHexString(io_ctrl_data.dig_output_bank, nr_dig_out_banks))
        If WaitReply(my_wait_handle) Then
            SendCommand_SetDigOutputs = 1
        Else
            SendCommand_SetDigOutputs = 0
        End If
        my_wait_handle.Release()
    End Function

    'Get the sample speed
    Public Overrides Function SendCommand_GetSampleSpeed() As Integer
        Dim my_wait_handle As ClWaitItem = Nothing
        ' Five asterisks are placed where the speed digits go; HandleMessage parses that text with
        ' Val when it arrives.
        ClaimWaitHandle(my_wait_handle, "RS=" & New String("*"c, 5))
        PostCommand("RS")
        If WaitReply(my_wait_handle) Then
            SendCommand_GetSampleSpeed = 1
        Else
            SendCommand_GetSampleSpeed = 0
        End If
        my_wait_handle.Release()
    End Function

    'Set when a counter will cause an event
    Public Overrides Function SendCommand_SetCounterNotifyDigInputs(ByVal i_counter_nr As Integer) As Integer
        Dim my_wait_handle As ClWaitItem = Nothing
        ' The enable flag is sent as its number text. For example, counter 0 with notification
        ' enabled posts "CT0NEDI1" and expects "CT0NEDI=1".
        ClaimWaitHandle(my_wait_handle, "CT" & i_counter_nr.ToString & "NEDI" & "=" & io_ctrl_data.counter(i_counter_nr).notify_dig_in_enable.ToString)
        PostCommand("CT" & i_counter_nr.ToString & "NEDI" & io_ctrl_data.counter(i_counter_nr).notify_dig_in_enable.ToString)
        If WaitReply(my_wait_handle) Then
            SendCommand_SetCounterNotifyDigInputs = 1
        Else
            SendCommand_SetCounterNotifyDigInputs = 0
        End If
        my_wait_handle.Release()
    End Function

    'Set when a counter will cause an event
    Public Overrides Function SendCommand_SetCounterNotifyValue(ByVal i_counter_nr As Integer) As Integer
        Dim my_wait_handle As ClWaitItem = Nothing
        ' Claimed without reply text because the expected reply depends on the notify mode. If the
        ' mode matches none of the three branches, no command is posted and no reply text is
        ' added.
        ClaimWaitHandle(my_wait_handle)
        If (io_ctrl_data.counter(i_counter_nr).notify_value_enable = eNotifyValue.off) Then
            ' Off posts "CTnNVD" and expects "CTnNV=D", which HandleCounterMessage maps back to
            ' eNotifyValue.off.
            my_wait_handle.AddReplyText("CT" & i_counter_nr.ToString & "NV=" & "D")
            PostCommand("CT" & i_counter_nr.ToString & "NV" & "D")
        ElseIf (io_ctrl_data.counter(i_counter_nr).notify_value_enable = eNotifyValue.value) Then
            PostCommand("CT" & i_counter_nr.ToString & "NV" & FromIntToHexString(io_ctrl_data.counter(i_counter_nr).notify_value, io_ctrl_data.counter(i_counter_nr).nr_bytes * 2))
            my_wait_handle.AddReplyText("CT" & i_counter_nr.ToString & "NV=" & FromIntToHexString(io_ctrl_data.counter(i_counter_nr).notify_value, io_ctrl_data.counter(i_counter_nr).nr_bytes * 2))
        ElseIf (io_ctrl_data.counter(i_counter_nr).notify_value_enable = eNotifyValue.delta) Then
            ' Delta mode sends the "ND" command, but the awaited reply is an "NV=" line with any 4
            ' digits.
            PostCommand("CT" & i_counter_nr.ToString & "ND" & FromIntToHexString(io_ctrl_data.counter(i_counter_nr).notify_value, io_ctrl_data.counter(i_counter_nr).nr_bytes * 2))
            my_wait_handle.AddReplyText("CT" & i_counter_nr.ToString & "NV=" & New String("*"c, io_ctrl_data.counter(i_counter_nr).nr_bytes * 2))
        End If

        If WaitReply(my_wait_handle) Then
            SendCommand_SetCounterNotifyValue = 1
        Else
            SendCommand_SetCounterNotifyValue = 0
        End If
        my_wait_handle.Release()
    End Function

    'Get a counter value
    Public Overrides Function SendCommand_GetCounterValue(ByVal i_counter_nr As Integer) As Integer
        Dim my_wait_handle As ClWaitItem = Nothing
        ' The read command is "CTnG", and the reply must be "CTn=" followed by any 4 digits.
        ClaimWaitHandle(my_wait_handle, "CT" & i_counter_nr.ToString & "=" & New String("*"c, io_ctrl_data.counter(i_counter_nr).nr_bytes * 2))
        PostCommand("CT" & i_counter_nr.ToString & "G")
        If WaitReply(my_wait_handle) Then
            SendCommand_GetCounterValue = 1
        Else
            SendCommand_GetCounterValue = 0
        End If
        my_wait_handle.Release()
    End Function

    ' Set a counter value
    Public Overrides Function SendCommand_SetCounterValue(ByVal i_counter_nr As Integer) As Integer
        Dim my_wait_handle As ClWaitItem = Nothing
        ClaimWaitHandle(my_wait_handle, "CT" & i_counter_nr.ToString & "=" & New String("*"c, io_ctrl_data.counter(i_counter_nr).nr_bytes * 2))
        ' The new value is sent after "A" as 4 hex digits. The awaited reply accepts any digits
        ' after "CTn=", so it does not check that the device echoes the value sent.
        PostCommand("CT" & i_counter_nr.ToString & "A" & FromIntToHexString(io_ctrl_data.counter(i_counter_nr).value, io_ctrl_data.counter(i_counter_nr).nr_bytes * 2))
        If WaitReply(my_wait_handle) Then
            SendCommand_SetCounterValue = 1
        Else
            SendCommand_SetCounterValue = 0
        End If
        my_wait_handle.Release()
    End Function

    'Set pulse generator parameters
    Public Overrides Function SendCommand_SetPulseSettings(ByVal i_pulse_nr As Integer, ByVal i_output_bank As Integer, ByVal i_output_nr As Integer, _
ByVal i_is_falling_edge As Integer, ByVal i_delay_ms As Integer, ByVal i_length_ms As Integer) As Integer
        Dim the_command As String
        Dim the_info As String = ""
        Dim my_wait_handle As ClWaitItem = Nothing
        ' The command always addresses bank "B0", followed by "O" and the output number.
        the_command = "PULSE" & i_pulse_nr.ToString & "SB0O" & i_output_nr.ToString
        ' The settings text is built as "D", the delay, the first edge letter, the length, the
        ' opposite edge letter, a zero field, and a closing ".". Each number is four digits from
        ' FromIntToHexString. With i_is_falling_edge = 0 the letters are "R" then "F"; with any
        ' other value they are "F" then "R".
        the_info &= "D" & FromIntToHexString(i_delay_ms, 4)
        If (i_is_falling_edge = 0) Then
            the_info &= "R"
        Else
            the_info &= "F"
        End If
        the_info &= FromIntToHexString(i_length_ms, 4)
        If (i_is_falling_edge = 0) Then
            the_info &= "F"
        Else
            the_info &= "R"
        End If
        the_info &= FromIntToHexString(0, 4)
        the_info &= "."

        ' The expected reply inserts "S=" after the pulse number and echoes the same bank, output
        ' and settings text that was posted.
        ClaimWaitHandle(my_wait_handle, "PULSE" & i_pulse_nr.ToString & "S=" & "B0O" & i_output_nr.ToString & the_info & "")
        PostCommand(the_command & the_info)
        If WaitReply(my_wait_handle) Then
            SendCommand_SetPulseSettings = 1
        Else
            SendCommand_SetPulseSettings = 0
        End If
        my_wait_handle.Release()
    End Function

    'Fire a pulse
    Public Overrides Function SendCommand_FirePulse(ByVal i_pulse_nr As Integer) As Integer
        Dim my_wait_handle As ClWaitItem = Nothing
        ' Firing posts "PULSEnR" and waits for "PULSEn=R". HandleMessage accepts PULSE lines
        ' without storing anything.
        ClaimWaitHandle(my_wait_handle, "PULSE" & i_pulse_nr.ToString & "=R")
        PostCommand("PULSE" & i_pulse_nr.ToString & "R")
        If WaitReply(my_wait_handle) Then
            SendCommand_FirePulse = 1
        Else
            SendCommand_FirePulse = 0
        End If
        my_wait_handle.Release()
    End Function

    'Set a counter to start a pulse generator when compare matches
    Public Overrides Function SendCommand_SetFirePulseOnCounterCompare(ByVal i_counter_nr As Integer, ByVal i_enabled As Integer, ByVal i_pulse_nr As Integer) As Integer
        Dim the_command As String
        Dim check_string As String
        Dim my_wait_handle As ClWaitItem = Nothing

        ' Disabled posts "CTnNPD". Enabled appends "E" and the pulse number, so counter 1 with
        ' pulse 2 posts "CT1NPE2" and expects "CT1NP=E2", which HandleCounterMessage accepts
        ' through its NP= case.
        the_command = "CT" & i_counter_nr.ToString & "NP"
        check_string = "CT" & i_counter_nr.ToString & "NP" & "="
        If (i_enabled = 0) Then
            the_command &= "D"
            check_string &= "D"
        Else
            the_command &= "E" & i_pulse_nr.ToString
            check_string &= "E" & i_pulse_nr.ToString

        End If
        ClaimWaitHandle(my_wait_handle, check_string)
        PostCommand(the_command)
        If WaitReply(my_wait_handle) Then
            SendCommand_SetFirePulseOnCounterCompare = 1
        Else
            SendCommand_SetFirePulseOnCounterCompare = 0
        End If
        my_wait_handle.Release()
    End Function

#End Region

End Class
