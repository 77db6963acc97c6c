''' <summary>
''' Implements the text protocol for one USB I/O device model: it sizes the shared io_ctrl_data
''' arrays, turns replies and events from the device into state in io_ctrl_data, and sends commands.
''' Each SendCommand_ method claims a wait item with the reply text it expects, posts the command,
''' waits for that reply, then releases the item. The returned value is 1 if the wait succeeds and 0
''' if not. Replies reach HandleMessage, which updates io_ctrl_data and fires the registered
''' handlers for event messages. Counter replies are passed on to HandleCounterMessage.
''' </summary>
Public Class Cl_prot_USB_IO_301
    Inherits cl_base_prot_USB_IO

    Public Sub New(ByRef i_my_base As Cl_IO_ctrl, ByRef i_io_ctrl_data As ClIoCtrlData)
        MyBase.New(i_my_base, i_io_ctrl_data)
        ' The base class supplies the bank and counter counts. ReDim x(n - 1) with a count of 0
        ' gives an empty array, so later loops over these arrays do nothing.
        ReDim io_ctrl_data.dig_input_bank(nr_dig_in_banks - 1)
        ReDim io_ctrl_data.dig_input_notify(nr_dig_in_banks - 1)
        ReDim io_ctrl_data.dig_output_bank(nr_dig_out_banks - 1)
        ReDim io_ctrl_data.counter(nr_counters - 1)
        ' Counters 0 and 1 are 2 bytes wide. The SendCommand_ methods and HandleCounterMessage use
        ' nr_bytes * 2 as the number of hex digits in counter values, so counter 0 uses 4 digits.
        If nr_counters > 0 Then
            io_ctrl_data.counter(0).nr_bytes = 2
        End If
        If nr_counters > 1 Then
            io_ctrl_data.counter(1).nr_bytes = 2
        End If
        ReDim io_ctrl_data.event_timer_value(nr_counters - 1)
        ' All handlers start disabled and set to Nothing, so no event callback runs until a caller
        ' registers and enables one.
        For counter As Integer = 0 To nr_counters - 1
            io_ctrl_data.event_timer_value(counter).enabled = False
            io_ctrl_data.event_timer_value(counter).handler = Nothing
        Next
        ' There is one input-change event slot per input bit, 8 per bank, so 2 banks give slots 0
        ' to 15.
        ReDim io_ctrl_data.event_input_change(nr_dig_in_banks * 8 - 1)
        For notify As Integer = 0 To nr_dig_in_banks * 8 - 1
            io_ctrl_data.event_input_change(notify).enabled = False
            io_ctrl_data.event_input_change(notify).handler = Nothing
        Next
        io_ctrl_data.event_any_dig_input_change.enabled = False
        io_ctrl_data.event_any_dig_input_change.handler = Nothing
    End Sub
    Public Overrides Sub getProperties(ByRef oProps As IO_Ctrl_properties)
        ' These capabilities are fixed: one output bank, three pulse channels, and no input banks
        ' or counters.
        oProps.nr_dig_in_banks = 0
        oProps.nr_dig_out_banks = 1
        oProps.nr_counters = 0
        oProps.nr_pulses = 3
    End Sub
    Public Overrides Function HandleMessage(ByVal i_msg As String) As Boolean
        Dim is_event As Boolean = False
        ' The time-stamp arrays have one entry per counter. HandleTimeStamps fills them, and
        ' HandlerDigInputChange receives them with DI events.
        Dim time_stamp(nr_counters - 1) As Integer
        Dim time_stamp_found(nr_counters - 1) As Boolean
        Dim IntVal As Integer

        ' A reply that starts with Chr(255) is only logged here. The same text then still goes
        ' through the prefix checks below.
        If i_msg.IndexOf(Chr(255)) = 0 Then
            my_base.AddDiagText("found error! : " & i_msg & vbCrLf, Cl_IO_ctrl.enum_diags_level.standard)
        End If
        ' Unsolicited event messages start with "!". The mark is removed before the time stamps
        ' and the prefix checks, so an event "!DI=..." is parsed like a "DI=..." reply but also
        ' fires the change handler.
        If i_msg.IndexOf("!") = 0 Then
            my_base.AddDiagText("is event" & vbCrLf, Cl_IO_ctrl.enum_diags_level.low)
            is_event = True
            i_msg = i_msg.Substring(1)
            HandleTimeStamps(i_msg, time_stamp, time_stamp_found)
        End If

        ' An empty message, for example an event with nothing after "!", is accepted without any
        ' change and returns True.
        If i_msg = "" Then
        ElseIf i_msg.IndexOf("VER=") = 0 Then
            io_ctrl_data.FwVersionString = i_msg.Substring(Len("VER="))
        ElseIf i_msg.IndexOf("RESSRC=") = 0 Then
            ' Reads the digits after the '=' as hex bits; text that is not hex, such as the CLR
            ' reply, gives 0. When several bits are set, the lowest bit wins: 3 gives PwrOn.
            Integer.TryParse(i_msg.Substring("RESSRC=".Length), Globalization.NumberStyles.HexNumber, Nothing, IntVal)
            If (IntVal And &H1) <> 0 Then
                io_ctrl_data.RebootSource = eRebootSource.PwrOn
            ElseIf (IntVal And &H2) <> 0 Then
                io_ctrl_data.RebootSource = eRebootSource.ResetButton
            ElseIf (IntVal And &H4) <> 0 Then
                io_ctrl_data.RebootSource = eRebootSource.PowerDip
            ElseIf (IntVal And &H8) <> 0 Then
                io_ctrl_data.RebootSource = eRebootSource.WatchDog
            ElseIf (IntVal And &H10) <> 0 Then
                io_ctrl_data.RebootSource = eRebootSource.JTAG
            ElseIf (IntVal And &H20) <> 0 Then
                io_ctrl_data.RebootSource = eRebootSource.User
            ElseIf IntVal = 0 Then
                io_ctrl_data.RebootSource = eRebootSource.Clr
            Else
                io_ctrl_data.RebootSource = eRebootSource.NoData
            End If

        ElseIf i_msg.IndexOf("DI=") = 0 Then
            ' The input-change handler runs only for events that decode correctly. A solicited DI
            ' reply updates the bank bytes silently.
            If DecodeHexDataToByteArray(i_msg.Substring("DI=".Length), io_ctrl_data.dig_input_bank, nr_dig_in_banks) Then
                If is_event Then
                    io_ctrl_data.HandlerDigInputChange(time_stamp, time_stamp_found)
                End If
            Else
                my_base.AddDiagText("error: expected: " & "DI=" & New String("x"c, nr_dig_in_banks * 2) & ", got: " & i_msg & vbCrLf, Cl_IO_ctrl.enum_diags_level.standard)
            End If
        ElseIf i_msg.IndexOf("DIN=") = 0 Then
            If Not DecodeHexDataToByteArray(i_msg.Substring("DIN=".Length), io_ctrl_data.dig_input_notify, nr_dig_in_banks) Then
                my_base.AddDiagText("error: expected: " & "DIN=" & New String("x"c, nr_dig_in_banks * 2) & ", got: " & i_msg & vbCrLf, Cl_IO_ctrl.enum_diags_level.standard)
            End If
        ElseIf i_msg.IndexOf("DO=") = 0 Then
            If Not DecodeHexDataToByteArray(i_msg.Substring("DO=".Length), io_ctrl_data.dig_output_bank, nr_dig_out_banks) Then
                my_base.AddDiagText("error: expected: " & "DO=" & New String("x"c, nr_dig_out_banks * 2) & ", got: " & i_msg & vbCrLf, Cl_IO_ctrl.enum_diags_level.standard)
            End If
        ElseIf i_msg.IndexOf("CT") = 0 Then
            If HandleCounterMessage(i_msg.Substring("CT".Length), is_event) <> 0 Then
            End If
        ElseIf i_msg.IndexOf("RS=") = 0 Then
            ' Val reads the leading number and gives 0 for text without digits.
            io_ctrl_data.samples_per_second = CInt(Val(i_msg.Substring("RS=".Length)))
        ElseIf i_msg.IndexOf("PULSE") = 0 Then
        Else
            my_base.AddDiagText("unknown response: " & i_msg & vbCrLf, Cl_IO_ctrl.enum_diags_level.standard)
            ' Only messages matching none of the prefixes return False.
            Return False
        End If
        Return True
    End Function
    ''' <summary>
    ''' Parses the part of a counter reply after "CT". The first character is the counter number and
    ''' the rest selects the field. For example, "1=00FF" with a 2-byte counter decodes 4 hex digits
    ''' into counter(1).value. Returns 1 for a recognized field and 0 otherwise.
    ''' </summary>
    Public Function HandleCounterMessage(ByVal i_msg As String, ByVal i_is_event As Boolean) As Integer
        Dim counter_nr As Integer
        ' Only one digit is read, and Val gives 0 for a non-digit, so such a message is applied to
        ' counter 0.
        counter_nr = CInt(Val(i_msg.Substring(0, 1)))
        i_msg = i_msg.Substring(1)
        If i_msg.IndexOf("=") = 0 Then
            ' The counter array is locked while the value is decoded, so readers holding the same
            ' lock never see a partly written value.
            SyncLock io_ctrl_data.counter
                DecodeHexDataToInt(i_msg.Substring("=".Length), io_ctrl_data.counter(counter_nr).value, io_ctrl_data.counter(counter_nr).nr_bytes * 2)
            End SyncLock
            ' The handler is called after the lock is released, so a callback does not hold the
            ' lock while it runs.
            If i_is_event Then
                If io_ctrl_data.event_timer_value(counter_nr).enabled Then
                    If io_ctrl_data.event_timer_value(counter_nr).handler IsNot Nothing Then
                        io_ctrl_data.event_timer_value(counter_nr).handler.Invoke(counter_nr, io_ctrl_data.counter(counter_nr).value)
                    End If
                End If
            End If
        ElseIf i_msg.IndexOf("NV=") = 0 Then
            ' "D" means notification is disabled. Any other text is taken as the hex compare
            ' value, which enables value notification.
            If i_msg.Substring(Len("NV=")) = "D" Then
                io_ctrl_data.counter(counter_nr).notify_value_enable = eNotifyValue.off
            Else
                ' The compare value and its enable flag are set under one lock so that they always
                ' change together.
                SyncLock io_ctrl_data.counter
                    DecodeHexDataToInt(i_msg.Substring("NV=".Length), io_ctrl_data.counter(counter_nr).notify_value, io_ctrl_data.counter(counter_nr).nr_bytes * 2)
                    io_ctrl_data.counter(counter_nr).notify_value_enable = eNotifyValue.value
                End SyncLock
            End If
        ElseIf i_msg.IndexOf("NEDI=") = 0 Then
            ' Only the exact text "0" disables input notification. Any other text enables it.
            If i_msg.Substring(Len("NEDI=")) = "0" Then
                io_ctrl_data.counter(counter_nr).notify_dig_in_enable = 0
            Else
                io_ctrl_data.counter(counter_nr).notify_dig_in_enable = 1
            End If
        ElseIf i_msg.IndexOf("NP=") = 0 Then
        Else
            my_base.AddDiagText("CT unknown response: " & i_msg & vbCrLf, Cl_IO_ctrl.enum_diags_level.standard)
            Return 0
        End If
        Return 1
    End Function

    '**************************************************************************************
    ' Communication with HW
    '**************************************************************************************
    Public Overrides Function SendCommand_GetFirmwareVersionText() As Integer
        Dim send_success As Integer
        Dim WaitItem As cl_base_prot_USB_IO.ClWaitItem = Nothing

        ' The expected reply has one '*' for each character whose value cannot be known
        ' beforehand, here the five characters of the version text.
        ClaimWaitHandle(WaitItem, "VER=" & New String("*"c, 5))
        PostCommand("VER")
        If WaitReply(WaitItem) Then
            send_success = 1
        Else
            send_success = 0
        End If
        ' The wait item is released whether or not the wait succeeded, so a later command can
        ' claim it.
        WaitItem.Release()

        Return send_success
    End Function
    Public Overrides Function SendCommand_RetreiveAllData(ByVal i_also_settings As Boolean) As Integer
        Dim Cmd As String = ""
        Dim send_success As Integer
        Dim WaitItem As cl_base_prot_USB_IO.ClWaitItem = Nothing

        ' Both commands go out in one post, separated by a carriage return. The single wait item
        ' collects both expected replies before WaitReply returns.
        ClaimWaitHandle(WaitItem)

        Cmd &= "DOG" & vbCr
        WaitItem.AddReplyText("DO=" & New String("*"c, 2 * nr_dig_out_banks))
        Cmd &= "RS" & vbCr
        WaitItem.AddReplyText("RS=" & New String("*"c, 5))

        PostCommand(Cmd)
        If WaitReply(WaitItem) Then
            send_success = 1
        Else
            send_success = 0
        End If
        WaitItem.Release()

        Return send_success
    End Function

    Public Overrides Function SendCommand_GetDigInputs() As Integer
        Dim send_success As Integer
        Dim WaitItem As cl_base_prot_USB_IO.ClWaitItem = Nothing

        ClaimWaitHandle(WaitItem, "DI=" & New String("*"c, 2 * nr_dig_in_banks))
        PostCommand("DIG")
        If WaitReply(WaitItem) Then
            send_success = 1
        Else
            send_success = 0
        End If
        WaitItem.Release()

        Return send_success
    End Function

    Public Overrides Function SendCommand_SetDigInputNotify() As Integer
        Dim send_success As Integer
        Dim WaitItem As cl_base_prot_USB_IO.ClWaitItem = Nothing
        ' The device echoes the mask it has accepted, so the expected reply contains the same hex
        ' text that is sent. A reply with a different mask will not match.
        ClaimWaitHandle(WaitItem, "DIN=" & FromByteArrayToHexString(io_ctrl_data.dig_input_notify, nr_dig_in_banks))
        PostCommand("DIN" & FromByteArrayToHexString(io_ctrl_data.dig_input_notify, nr_dig_in_banks))
        If WaitReply(WaitItem) Then
            send_success = 1
        Else
            send_success = 0
        End If
        WaitItem.Release()

        Return send_success
    End Function

    Public Overrides Function SendCommand_GetDigOutputs() As Integer
        Dim send_success As Integer
        Dim WaitItem As cl_base_prot_USB_IO.ClWaitItem = Nothing

        ClaimWaitHandle(WaitItem, "DO=" & New String("*"c, 2 * nr_dig_out_banks))
        PostCommand("DOG")
        If WaitReply(WaitItem) Then
            send_success = 1
        Else
            send_success = 0
        End If
        WaitItem.Release()

        Return send_success
    End Function
    Public Overrides Function SendCommand_SetDigOutputs() As Integer
        Dim send_success As Integer
        Dim WaitItem As cl_base_prot_USB_IO.ClWaitItem = Nothing

        ' "DOA" sets all output banks. The reply is expected as "DO=" with exactly the written
        ' hex, which confirms the new output state.
        ClaimWaitHandle(WaitItem, "DO=" & FromByteArrayToHexString(io_ctrl_data.dig_output_bank, nr_dig_out_banks))
        PostCommand("DOA" & FromByteArrayToHexString(io_ctrl_data.dig_output_bank, nr_dig_out_banks))
        If WaitReply(WaitItem) Then
            send_success = 1
        Else
            send_success = 0
        End If
        WaitItem.Release()

        Return send_success
    End Function
    Public Overrides Function SendCommand_GetSampleSpeed() As Integer
        Dim send_success As Integer
        Dim WaitItem As cl_base_prot_USB_IO.ClWaitItem = Nothing

        ClaimWaitHandle(WaitItem, "RS=" & New String("*"c, 5))
        PostCommand("RS")
        If WaitReply(WaitItem) Then
            send_success = 1
        Else
            send_success = 0
        End If
        WaitItem.Release()

        Return send_success
    End Function

    Public Overrides Function SendCommand_SetCounterNotifyDigInputs(ByVal i_counter_nr As Integer) As Integer
        Dim send_success As Integer
        Dim WaitItem As cl_base_prot_USB_IO.ClWaitItem = Nothing

        ' The expected reply echoes the enable flag, for example command "CT0NEDI1" and reply
        ' "CT0NEDI=1".
        ClaimWaitHandle(WaitItem, "CT" & i_counter_nr.ToString() & "NEDI=" & io_ctrl_data.counter(i_counter_nr).notify_dig_in_enable.ToString())
        PostCommand("CT" & i_counter_nr.ToString() & "NEDI" & io_ctrl_data.counter(i_counter_nr).notify_dig_in_enable.ToString())
        If WaitReply(WaitItem) Then
            send_success = 1
        Else
            send_success = 0
        End If
        WaitItem.Release()

        Return send_success
    End Function
    Public Overrides Function SendCommand_SetCounterNotifyValue(ByVal i_counter_nr As Integer) As Integer
        Dim send_success As Integer
        Dim WaitItem As cl_base_prot_USB_IO.ClWaitItem = Nothing

        ' The wait item is claimed without text because both the command and the expected reply
        ' depend on the notify mode chosen below.
        ClaimWaitHandle(WaitItem)
        Select Case io_ctrl_data.counter(i_counter_nr).notify_value_enable
            Case eNotifyValue.off
                ' Disabling sends "CTnNVD" and expects "CTnNV=D", which HandleCounterMessage turns
                ' back into eNotifyValue.off.
                WaitItem.AddReplyText("CT" & i_counter_nr.ToString() & "NV=D")
                PostCommand("CT" & i_counter_nr.ToString() & "NVD")
            Case eNotifyValue.value
                PostCommand("CT" & i_counter_nr.ToString() & "NV" & FromIntToHexString(io_ctrl_data.counter(i_counter_nr).notify_value, io_ctrl_data.counter(i_counter_nr).nr_bytes * 2))
                WaitItem.AddReplyText("CT" & i_counter_nr.ToString() & "NV=" & FromIntToHexString(io_ctrl_data.counter(i_counter_nr).notify_value, io_ctrl_data.counter(i_counter_nr).nr_bytes * 2))
            Case eNotifyValue.delta
                ' Delta mode sends "ND" but expects an "NV=" reply with unknown digits, because
                ' only the reply's shape, not its value, is known beforehand.
                PostCommand("CT" & i_counter_nr.ToString() & "ND" & FromIntToHexString(io_ctrl_data.counter(i_counter_nr).notify_value, io_ctrl_data.counter(i_counter_nr).nr_bytes * 2))
                WaitItem.AddReplyText("CT" & i_counter_nr.ToString() & "NV=" & New String("*"c, io_ctrl_data.counter(i_counter_nr).nr_bytes * 2))
        End Select
        If WaitReply(WaitItem) Then
            send_success = 1
        Else
            send_success = 0
        End If
        WaitItem.Release()

        Return send_success
    End Function
    Public Overrides Function SendCommand_GetCounterValue(ByVal i_counter_nr As Integer) As Integer
        Dim send_success As Integer
        Dim WaitItem As cl_base_prot_USB_IO.ClWaitItem = Nothing

        ' A read sends "CTnG". The reply digits are unknown, so the expected text has nr_bytes * 2
        ' '*' characters. For a 2-byte counter this gives "CT0=****".
        ClaimWaitHandle(WaitItem, "CT" & i_counter_nr.ToString() & "=" & New String("*"c, io_ctrl_data.counter(i_counter_nr).nr_bytes * 2))
        PostCommand("CT" & i_counter_nr.ToString() & "G")
        If WaitReply(WaitItem) Then
            send_success = 1
        Else
            send_success = 0
        End If
        WaitItem.Release()

        Return send_success
    End Function
    Public Overrides Function SendCommand_SetCounterValue(ByVal i_counter_nr As Integer) As Integer
        Dim send_success As Integer
        Dim WaitItem As cl_base_prot_USB_IO.ClWaitItem = Nothing

        ' The new value is not compared in the reply. Only a "CTn=" reply of the right width is
        ' awaited, and HandleCounterMessage then stores the value the device reports.
        ClaimWaitHandle(WaitItem, "CT" & i_counter_nr.ToString() & "=" & New String("*"c, io_ctrl_data.counter(i_counter_nr).nr_bytes * 2))
        PostCommand("CT" & i_counter_nr.ToString() & "A" & FromIntToHexString(io_ctrl_data.counter(i_counter_nr).value, io_ctrl_data.counter(i_counter_nr).nr_bytes * 2))
        If WaitReply(WaitItem) Then
            send_success = 1
        Else
            send_success = 0
        End If
        WaitItem.Release()

        Return send_success
    End Function

    Public Overrides Function SendCommand_SetPulseSettings(ByVal i_pulse_nr As Integer, ByVal i_output_bank As Integer, ByVal i_output_nr As Integer, ByVal i_is_falling_edge As Integer, ByVal i_delay_ms As Integer, ByVal i_length_ms As Integer) As Integer
        Dim send_success As Integer
        Dim WaitItem As cl_base_prot_USB_IO.ClWaitItem = Nothing

        Dim VarsString As String = ""
        Dim CmdString, ReadbackString As String

        ' The command always names output bank B0, with the output number after "O".
        CmdString = "PULSE" & i_pulse_nr.ToString() & "SB0O" & i_output_nr.ToString()
        ' The timing part is "D", the delay, the start edge letter, the length, the opposite edge
        ' letter, and a zero field, each hex field 4 wide, ending with ".". A rising pulse
        ' (i_is_falling_edge = 0) gives "R" before the length and "F" after it, and a falling
        ' pulse gives the reverse.
        VarsString &= "D" & FromIntToHexString(i_delay_ms, 4)
        If i_is_falling_edge = 0 Then
            VarsString &= "R"
        Else
            VarsString &= "F"
        End If
        VarsString &= FromIntToHexString(i_length_ms, 4)
        If i_is_falling_edge = 0 Then
            VarsString &= "F"
        Else
            VarsString &= "R"
        End If
        VarsString &= FromIntToHexString(0, 4)
        VarsString &= "."
        ' The readback is the same text with "=" inserted after "S". For example, command
        ' "PULSE1SB0O2..." is expected back as "PULSE1S=B0O2...".
        ReadbackString = "PULSE" & i_pulse_nr.ToString() & "S=B0O" & i_output_nr.ToString() & VarsString

        ClaimWaitHandle(WaitItem, ReadbackString)

        PostCommand(CmdString & VarsString)
        If WaitReply(WaitItem) Then
            send_success = 1
        Else
            send_success = 0
        End If
        WaitItem.Release()

        Return send_success
    End Function
    Public Overrides Function SendCommand_FirePulse(ByVal i_pulse_nr As Integer) As Integer
        Dim send_success As Integer
        Dim WaitItem As cl_base_prot_USB_IO.ClWaitItem = Nothing

        ' Firing sends "PULSEnR" and waits for "PULSEn=R".
        ClaimWaitHandle(WaitItem, "PULSE" & i_pulse_nr.ToString() & "=R")
        PostCommand("PULSE" & i_pulse_nr.ToString() & "R")
        If WaitReply(WaitItem) Then
            send_success = 1
        Else
            send_success = 0
        End If
        WaitItem.Release()

        Return send_success
    End Function
    Public Overrides Function SendCommand_SetFirePulseOnCounterCompare(ByVal i_counter_nr As Integer, ByVal i_enabled As Integer, ByVal i_pulse_nr As Integer) As Integer
        Dim cmd_string, rb_string As String
        Dim send_success As Integer
        Dim WaitItem As cl_base_prot_USB_IO.ClWaitItem = Nothing

        ' Command and readback are built side by side and differ only by the "=" after "NP". For
        ' example, disabling counter 0 sends "CT0NPD" and expects "CT0NP=D", and enabling it with
        ' pulse 2 sends "CT0NPE2".
        cmd_string = "CT" & i_counter_nr.ToString() & "NP"
        rb_string = "CT" & i_counter_nr.ToString() & "NP="
        If i_enabled = 0 Then
            cmd_string &= "D"
            rb_string &= "D"
        Else
            cmd_string &= "E" & i_pulse_nr.ToString()
            rb_string &= "E" & i_pulse_nr.ToString()
        End If

        ClaimWaitHandle(WaitItem, rb_string)
        PostCommand(cmd_string)
        If WaitReply(WaitItem) Then
            send_success = 1
        Else
            send_success = 0
        End If
        WaitItem.Release()

        Return send_success
    End Function

End Class
