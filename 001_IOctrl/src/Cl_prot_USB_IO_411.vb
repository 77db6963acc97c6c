''' <summary>
''' Drives a USB IO device with one 8-bit input bank, one output bank, two 2-byte counters and three
''' pulse outputs, all over a line-based text protocol. Each SendCommand method claims a wait item
''' that holds the reply text it expects, with asterisks standing in for characters that vary. It
''' then posts the command, waits, releases the item, and returns 1 if WaitReply succeeded and 0
''' otherwise. Replies and unsolicited "!" events arrive as strings in HandleMessage, which decodes
''' them into the shared io_ctrl_data and calls the registered handlers; counter replies go through
''' HandleCounterMessage. The constructor must size the io_ctrl_data arrays before any message is
''' decoded, because decoding writes into them by index.
''' </summary>
Public Class Cl_prot_USB_IO_411 : Inherits cl_base_prot_USB_IO

#Region "Class Constructor"

    Public Sub New(ByRef i_my_base As Cl_IO_ctrl, ByRef i_io_ctrl_data As ClIoCtrlData)
        MyBase.New(i_my_base, i_io_ctrl_data)

        'set the properties of this device 

        'we have 8 bits per banks
        nr_dig_in_banks = 1
        ' These counts size every io_ctrl_data array below and the reply patterns the commands
        ' build. getProperties repeats them as literals, so any change must be made in both
        ' places.
        nr_dig_out_banks = 1
        ' Counter numbers are sent and parsed as a single digit, so this device only ever uses
        ' counters 0 and 1.
        nr_counters = 2
        nr_pulses = 3

        'Add here all entities of io_ctrl_data that need initialisation
        'when this class is created

        ReDim io_ctrl_data.dig_input_bank(nr_dig_in_banks - 1)
        ReDim io_ctrl_data.dig_input_notify(nr_dig_in_banks - 1)
        ReDim io_ctrl_data.dig_output_bank(nr_dig_out_banks - 1)
        ReDim io_ctrl_data.counter(nr_counters - 1)
        ' nr_bytes sets the hex width used for counter values in both directions: 2 bytes give 4
        ' hex characters, so a value reply is matched as "CT0=****".
        io_ctrl_data.counter(0).nr_bytes = 2
        io_ctrl_data.counter(1).nr_bytes = 2
        ' There is one event slot per counter, indexed by the counter digit in
        ' HandleCounterMessage.
        ReDim io_ctrl_data.event_timer_value(nr_counters - 1)
        For i As Integer = 0 To nr_counters - 1
            io_ctrl_data.event_timer_value(i).enabled = False
            io_ctrl_data.event_timer_value(i).handler = Nothing
        Next

        ' There is one input-change slot per input bit: 1 bank times 8 bits gives indices 0 to 7.
        ReDim io_ctrl_data.event_input_change(nr_dig_in_banks * 8 - 1)
        For i As Integer = 0 To nr_dig_in_banks * 8 - 1
            io_ctrl_data.event_input_change(i).enabled = False
            io_ctrl_data.event_input_change(i).handler = Nothing
        Next

        ' Every handler starts disabled and empty, so no callback runs until the caller registers
        ' and enables one.
        io_ctrl_data.event_any_dig_input_change.enabled = False
        io_ctrl_data.event_any_dig_input_change.handler = Nothing

    End Sub

#End Region

    ''' <summary>
    ''' Reports the same counts the constructor uses, written again as literals rather than read
    ''' from the fields.
    ''' </summary>
    Public Overrides Sub getProperties(ByRef oProps As IO_Ctrl_properties)

        oProps.nr_dig_in_banks = 1
        oProps.nr_dig_out_banks = 1
        oProps.nr_counters = 2
        oProps.nr_pulses = 3

    End Sub

    Public Overrides Function HandleMessage(ByVal i_msg As String) As Boolean

        Dim is_event As Boolean = False
        ' Both arrays have one entry per counter. HandleTimeStamps fills them only for "!" events,
        ' and they are passed on to the input-change handler.
        Dim time_stamp(nr_counters - 1) As Integer
        Dim time_stamp_found(nr_counters - 1) As Boolean
        Dim obtained_reset_state As Integer

        ' A message starting with Chr(255) is only logged here. Processing then continues, and
        ' because no prefix below matches, it ends as an unknown response returning False.
        If i_msg.IndexOf(Chr(255)) = 0 Then
            my_base.AddDiagText("found error! : " & i_msg & vbCrLf, Cl_IO_ctrl.enum_diags_level.standard)
        End If

        ' The "!" prefix marks a message the device sent on its own. It is stripped so the prefix
        ' tests below see the same text as for a polled reply.
        If i_msg.IndexOf("!") = 0 Then
            my_base.AddDiagText("is event" & vbCrLf, Cl_IO_ctrl.enum_diags_level.low)
            is_event = True
            i_msg = i_msg.Substring(1)
            HandleTimeStamps(i_msg, time_stamp, time_stamp_found)
        End If

        ' A bare "!" leaves nothing to decode and counts as handled.
        If i_msg = "" Then
            Return True
        End If


        ' Prefixes are tested with IndexOf = 0. "DIN=" cannot match the "DI=" test because its
        ' third character is N, not "=".
        If (i_msg.IndexOf("VER=") = 0) Then

            ' Everything after "VER=" is stored unchanged as the firmware text.
            io_ctrl_data.FwVersionString = i_msg.Substring(4, i_msg.Length - 4)

        ElseIf (i_msg.IndexOf("RESSRC=") = 0) Then

            ' Reads the digits after "RESSRC=" as hex bits. Text that is not hex, such as the
            ' CLR reply, gives 0, which maps to Clr.
            Integer.TryParse(i_msg.Substring("RESSRC=".Length), Globalization.NumberStyles.HexNumber, Nothing, obtained_reset_state)
            ' Bits are tested from the lowest up and the first set bit wins. For example, 05 (bits
            ' 0 and 2) gives PwrOn, and 40 (only bit 6) falls through to NoData.
            If (obtained_reset_state And (2 ^ 0)) Then
                io_ctrl_data.RebootSource = eRebootSource.PwrOn
            ElseIf (obtained_reset_state And (2 ^ 1)) Then
                io_ctrl_data.RebootSource = eRebootSource.ResetButton
            ElseIf (obtained_reset_state And (2 ^ 2)) Then
                io_ctrl_data.RebootSource = eRebootSource.PowerDip
            ElseIf (obtained_reset_state And (2 ^ 3)) Then
                io_ctrl_data.RebootSource = eRebootSource.WatchDog
            ElseIf (obtained_reset_state And (2 ^ 4)) Then
                io_ctrl_data.RebootSource = eRebootSource.JTAG
            ElseIf (obtained_reset_state And (2 ^ 5)) Then
                io_ctrl_data.RebootSource = eRebootSource.User
            ElseIf (obtained_reset_state = 0) Then
                io_ctrl_data.RebootSource = eRebootSource.Clr
            Else
                io_ctrl_data.RebootSource = eRebootSource.NoData
            End If


        ElseIf (i_msg.IndexOf("DI=") = 0) Then

            ' The hex digits after "DI=" go into the input bank. Only event messages call the
            ' change handler with the time stamps; polled replies update the bank silently.
            If (DecodeHexDataToByteArray(i_msg.Substring("DI=".Length), io_ctrl_data.dig_input_bank, nr_dig_in_banks)) Then
                If (is_event) Then
                    io_ctrl_data.HandlerDigInputChange(time_stamp, time_stamp_found)
                End If
            Else
                'invalid response from slave
                my_base.AddDiagText("error: expected: DI=" & New String("x", nr_dig_in_banks * 2) & ", got: " & i_msg & vbCrLf, Cl_IO_ctrl.enum_diags_level.standard)
            End If

        ElseIf (i_msg.IndexOf("DIN=") = 0) Then

            ' The mask is decoded into dig_input_notify, so after a set command the stored mask
            ' reflects what the device actually echoed.
            If (DecodeHexDataToByteArray(i_msg.Substring("DIN=".Length), io_ctrl_data.dig_input_notify, nr_dig_in_banks)) Then
            Else
                'invalid response from slave
                my_base.AddDiagText("error: expected: DIN=" & New String("x", nr_dig_in_banks * 2) & ", got: " & i_msg & vbCrLf, Cl_IO_ctrl.enum_diags_level.standard)
            End If

        ElseIf (i_msg.IndexOf("DO=") = 0) Then

            ' The output bank is overwritten with the state the device reports.
            If (DecodeHexDataToByteArray(i_msg.Substring("DO=".Length), io_ctrl_data.dig_output_bank, nr_dig_out_banks)) Then
            Else
                'invalid response from slave
                my_base.AddDiagText("error: expected: DO=" & New String("x", nr_dig_in_banks * 2) & ", got: " & i_msg & vbCrLf, Cl_IO_ctrl.enum_diags_level.standard)
            End If

        ElseIf (i_msg.IndexOf("CT") = 0) Then

            ' The result is not checked, so an unknown counter sub-reply is logged inside
            ' HandleCounterMessage but HandleMessage still returns True.
            If (HandleCounterMessage(i_msg.Substring("CT".Length), is_event)) Then
            End If

        ElseIf (i_msg.IndexOf("RS=") = 0) Then

            ' Val reads the leading number after "RS=", so "RS=100" gives 100 and text with no
            ' leading digits gives 0.
            io_ctrl_data.samples_per_second = Val(i_msg.Substring("RS=".Length))

        ElseIf (i_msg.IndexOf("PULSE") = 0) Then

        Else

            ' A "PULSE" reply reaches the empty branch above and is accepted without changing
            ' data. Anything that matches no prefix is logged and reported as not handled.
            my_base.AddDiagText("unknown response: " & i_msg & vbCrLf, Cl_IO_ctrl.enum_diags_level.standard)
            Return False

        End If

        Return True

    End Function

    ''' <summary>
    ''' Receives the text after "CT", such as "0=012C", "1NV=D" or "0NEDI=1". It returns 1 when the
    ''' sub-reply is known and 0 otherwise.
    ''' </summary>
    Public Function HandleCounterMessage(ByVal i_msg As String, ByVal i_is_event As Boolean) As Integer

        Dim counter_nr As Integer
        ' The first character is the counter digit; "0=012C" gives counter 0 and leaves "=012C".
        ' This device only has counters 0 and 1, so the digit must be 0 or 1 to stay inside the
        ' two-entry arrays.
        counter_nr = Val(i_msg.Substring(0, 1))
        i_msg = i_msg.Substring(1)

        If i_msg.IndexOf("=") = 0 Then

            ' The lock on the counter array serializes this write with other code that locks the
            ' same object.
            SyncLock io_ctrl_data.counter
                ' The value is decoded with a width of nr_bytes * 2, which is 4 hex characters.
                DecodeHexDataToInt(i_msg.Substring("=".Length), io_ctrl_data.counter(counter_nr).value, (io_ctrl_data.counter(counter_nr).nr_bytes * 2))
            End SyncLock

            If (i_is_event) Then

                ' The handler runs only for "!" events whose slot is enabled and has a delegate.
                ' It receives the counter number and the value just stored, and it runs outside
                ' the lock.
                If (io_ctrl_data.event_timer_value(counter_nr).enabled) Then
                    If (io_ctrl_data.event_timer_value(counter_nr).handler IsNot Nothing) Then
                        io_ctrl_data.event_timer_value(counter_nr).handler.Invoke(counter_nr, io_ctrl_data.counter(counter_nr).value)
                    End If
                End If
            End If

        ElseIf (i_msg.IndexOf("NV=") = 0) Then

            ' "D" means notification is disabled; any other text is treated as a hex threshold.
            If (i_msg.Substring("NV=".Length) = "D") Then

                io_ctrl_data.counter(counter_nr).notify_value_enable = eNotifyValue.off

            Else

                SyncLock io_ctrl_data.counter
                    DecodeHexDataToInt(i_msg.Substring("NV=".Length), io_ctrl_data.counter(counter_nr).notify_value, (io_ctrl_data.counter(counter_nr).nr_bytes * 2))
                    ' Storing any threshold switches the mode to value. This includes the reply to
                    ' a delta command, since that reply also arrives as "NV=".
                    io_ctrl_data.counter(counter_nr).notify_value_enable = eNotifyValue.value
                End SyncLock

            End If

        ElseIf (i_msg.IndexOf("NEDI=") = 0) Then

            ' Only the exact text "0" disables input notification; any other text sets the flag to
            ' 1.
            If (i_msg.Substring("NEDI=".Length) = "0") Then

                io_ctrl_data.counter(counter_nr).notify_dig_in_enable = 0

            Else

                io_ctrl_data.counter(counter_nr).notify_dig_in_enable = 1

            End If

        ElseIf (i_msg.IndexOf("NP=") = 0) Then

        Else

            'invalid response from slave
            my_base.AddDiagText("CT unknown response: " & i_msg & vbCrLf, Cl_IO_ctrl.enum_diags_level.standard)
            ' An "NP=" reply takes the empty branch above and counts as known; only the other
            ' forms end here.
            Return 0
        End If

        Return 1

    End Function

    Public Overrides Function SendCommand_GetFirmwareVersionText() As Integer

        'VER=
        Dim iWaitItem As ClWaitItem = Nothing

        ' The wait expects "VER=" followed by five variable characters. The reply's text is stored
        ' by HandleMessage, not by this method.
        ClaimWaitHandle(iWaitItem, "VER=" & New String("*", 5))
        PostCommand("VER")

        If WaitReply(iWaitItem) Then
            SendCommand_GetFirmwareVersionText = 1
        Else
            SendCommand_GetFirmwareVersionText = 0
        End If

        ' The wait item is released whether or not the reply came, so the next command can claim
        ' one.
        iWaitItem.Release()
    End Function

    Public Overrides Function SendCommand_RetreiveAllData(ByVal i_also_settings As Boolean) As Integer

        Dim postcmd As String
        Dim i As Integer

        Dim iWaitItem As ClWaitItem = Nothing
        ' One wait item collects an expected reply for each command packed into the single post
        ' below.
        ClaimWaitHandle(iWaitItem)

        postcmd = ""
        ' Commands are joined with carriage returns. With two counters the post is "DIG", "DOG",
        ' "RS", "CT0G", "CT1G", each ended by a CR.
        postcmd = postcmd & "DIG" & vbCr
        iWaitItem.AddReplyText("DI=" & New String("*", nr_dig_in_banks * 2))
        postcmd = postcmd & "DOG" & vbCr
        iWaitItem.AddReplyText("DO=" & New String("*", nr_dig_out_banks * 2))
        postcmd = postcmd & "RS" & vbCr
        iWaitItem.AddReplyText("RS=" & New String("*", 5))

        ' The loop runs over io_ctrl_data.counter.Length, so it follows the array size set in the
        ' constructor.
        For i = 0 To io_ctrl_data.counter.Length - 1
            postcmd = postcmd & "CT" & i.ToString & "G" & vbCr
            iWaitItem.AddReplyText("CT" & i.ToString & "=" & New String("*", io_ctrl_data.counter(i).nr_bytes * 2))
        Next

        PostCommand(postcmd)

        If WaitReply(iWaitItem) Then
            SendCommand_RetreiveAllData = 1
        Else
            SendCommand_RetreiveAllData = 0
        End If

        iWaitItem.Release()
    End Function

    Public Overrides Function SendCommand_GetDigInputs() As Integer

        'DI=
        Dim iWaitItem As ClWaitItem = Nothing

        ' The wait expects two hex characters per input bank, which is "DI=**" for this device.
        ClaimWaitHandle(iWaitItem, "DI=" & New String("*", nr_dig_in_banks * 2))
        PostCommand("DIG")
        If WaitReply(iWaitItem) Then
            SendCommand_GetDigInputs = 1
        Else
            SendCommand_GetDigInputs = 0
        End If

        iWaitItem.Release()
    End Function

    Public Overrides Function SendCommand_SetDigInputNotify() As Integer

        'DIN=
        Dim iWaitItem As ClWaitItem = Nothing

        ' The expected reply repeats the same hex mask that is sent after "DIN", so the wait looks
        ' for the device to echo the requested mask.
        ClaimWaitHandle(iWaitItem, "DIN=" & FromByteArrayToHexString(io_ctrl_data.dig_input_notify, nr_dig_in_banks))
        PostCommand("DIN" & FromByteArrayToHexString(io_ctrl_data.dig_input_notify, nr_dig_in_banks))
        If WaitReply(iWaitItem) Then
            SendCommand_SetDigInputNotify = 1
        Else
            SendCommand_SetDigInputNotify = 0
        End If

        iWaitItem.Release()
    End Function

    Public Overrides Function SendCommand_GetDigOutputs() As Integer

        'DO=
        Dim iWaitItem As ClWaitItem = Nothing

        ClaimWaitHandle(iWaitItem, "DO=" & New String("*", nr_dig_out_banks * 2))
        PostCommand("DOG")
        If WaitReply(iWaitItem) Then
            SendCommand_GetDigOutputs = 1
        Else
            SendCommand_GetDigOutputs = 0
        End If

        iWaitItem.Release()

    End Function

    Public Overrides Function SendCommand_SetDigOutputs() As Integer

        'DO=
        Dim iWaitItem As ClWaitItem = Nothing

        ClaimWaitHandle(iWaitItem, "DO=" & FromByteArrayToHexString(io_ctrl_data.dig_output_bank, nr_dig_out_banks))
        ' "DOA" plus the hex bank writes all outputs; the device's "DO=" reply must echo the same
        ' hex to satisfy the wait.
        PostCommand("DOA" & FromByteArrayToHexString(io_ctrl_data.dig_output_bank, nr_dig_out_banks))
        If WaitReply(iWaitItem) Then
            SendCommand_SetDigOutputs = 1
        Else
            SendCommand_SetDigOutputs = 0
        End If

        iWaitItem.Release()

    End Function

    Public Overrides Function SendCommand_GetSampleSpeed() As Integer

        'RS=
        Dim iWaitItem As ClWaitItem = Nothing

        ' Five wildcard characters are allowed for the sample rate digits.
        ClaimWaitHandle(iWaitItem, "RS=" & New String("*", 5))
        PostCommand("RS")
        If WaitReply(iWaitItem) Then
            SendCommand_GetSampleSpeed = 1
        Else
            SendCommand_GetSampleSpeed = 0
        End If

        iWaitItem.Release()
    End Function

    Public Overrides Function SendCommand_SetCounterNotifyDigInputs(ByVal i_counter_nr As Integer) As Integer

        'CT<counter_nr><addr len data>
        'CTA241
        'CT0=245
        Dim iWaitItem As ClWaitItem = Nothing

        ' For example, counter 1 with the flag 1 posts "CT1NEDI1" and waits for "CT1NEDI=1".
        ' HandleCounterMessage then stores the flag from that reply.
        ClaimWaitHandle(iWaitItem, "CT" & i_counter_nr.ToString & "NEDI=" & io_ctrl_data.counter(i_counter_nr).notify_dig_in_enable.ToString)
        PostCommand("CT" & i_counter_nr.ToString & "NEDI" & io_ctrl_data.counter(i_counter_nr).notify_dig_in_enable.ToString)
        If WaitReply(iWaitItem) Then
            SendCommand_SetCounterNotifyDigInputs = 1
        Else
            SendCommand_SetCounterNotifyDigInputs = 0
        End If

        iWaitItem.Release()
    End Function

    Public Overrides Function SendCommand_SetCounterNotifyValue(ByVal i_counter_nr As Integer) As Integer

        'CT<counter_nr><addr len data>
        'CTA241
        'CT0=245

        'check notify settings
        Dim iWaitItem As ClWaitItem = Nothing
        ClaimWaitHandle(iWaitItem)


        ' The command depends on the stored mode. Off posts "CT0NVD" and expects "CT0NV=D"; value
        ' posts "CT0NV" with 4 hex digits and expects them echoed.
        Select Case (io_ctrl_data.counter(i_counter_nr).notify_value_enable)

            Case (eNotifyValue.off)
                iWaitItem.AddReplyText("CT" & i_counter_nr.ToString & "NV=D")
                PostCommand("CT" & i_counter_nr.ToString & "NVD")

            Case (eNotifyValue.value)
                PostCommand("CT" & i_counter_nr.ToString & "NV" & FromIntToHexString(io_ctrl_data.counter(i_counter_nr).notify_value, (io_ctrl_data.counter(i_counter_nr).nr_bytes * 2)))
                iWaitItem.AddReplyText("CT" & i_counter_nr.ToString & "NV=" & FromIntToHexString(io_ctrl_data.counter(i_counter_nr).notify_value, io_ctrl_data.counter(i_counter_nr).nr_bytes * 2))

            ' Delta posts "ND" with the 4-digit step, but the wait accepts any "NV=" value because
            ' the device answers with a threshold. HandleCounterMessage then stores it and sets
            ' the mode to value.
            Case (eNotifyValue.delta)
                'might cause loop
                PostCommand("CT" & i_counter_nr.ToString & "ND" & FromIntToHexString(io_ctrl_data.counter(i_counter_nr).notify_value, (io_ctrl_data.counter(i_counter_nr).nr_bytes * 2)))
                iWaitItem.AddReplyText("CT" & i_counter_nr.ToString & "NV=" & New String("*", io_ctrl_data.counter(i_counter_nr).nr_bytes * 2))

        End Select

        If WaitReply(iWaitItem) Then
            SendCommand_SetCounterNotifyValue = 1
        Else
            SendCommand_SetCounterNotifyValue = 0
        End If

        iWaitItem.Release()
    End Function

    Public Overrides Function SendCommand_GetCounterValue(ByVal i_counter_nr As Integer) As Integer

        'CT<counter_nr><addr len data>
        'CTA241
        'CT0=245

        Dim iWaitItem As ClWaitItem = Nothing
        ' For example, counter 1 posts "CT1G" and waits for "CT1=" followed by four characters.
        ClaimWaitHandle(iWaitItem, "CT" & i_counter_nr.ToString & "=" & New String("*", io_ctrl_data.counter(i_counter_nr).nr_bytes * 2))
        PostCommand("CT" & i_counter_nr.ToString & "G")

        If WaitReply(iWaitItem) Then
            SendCommand_GetCounterValue = 1
        Else
            SendCommand_GetCounterValue = 0
        End If

        iWaitItem.Release()

    End Function


    Public Overrides Function SendCommand_SetCounterValue(ByVal i_counter_nr As Integer) As Integer

        'CT<counter_nr><addr len data>
        'CTA241
        'CT0=245

        Dim iWaitItem As ClWaitItem = Nothing
        ' Any 4-character value is accepted in reply, and HandleCounterMessage stores what the
        ' device reports rather than what was sent.
        ClaimWaitHandle(iWaitItem, "CT" & i_counter_nr.ToString & "=" & New String("*", io_ctrl_data.counter(i_counter_nr).nr_bytes * 2))
        ' "A" carries the new value as nr_bytes * 2 hex characters taken from io_ctrl_data.
        PostCommand("CT" & i_counter_nr.ToString & "A" & FromIntToHexString(io_ctrl_data.counter(i_counter_nr).value, io_ctrl_data.counter(i_counter_nr).nr_bytes * 2))

        If WaitReply(iWaitItem) Then
            SendCommand_SetCounterValue = 1
        Else
            SendCommand_SetCounterValue = 0
        End If

        iWaitItem.Release()

    End Function

    Public Overrides Function SendCommand_SetPulseSettings(ByVal i_pulse_nr As Integer, ByVal i_output_bank As Integer, ByVal i_output_nr As Integer, ByVal i_is_falling_edge As Integer, ByVal i_delay_ms As Integer, ByVal i_length_ms As Integer) As Integer

        Dim postcmd As String
        Dim pulse_timing As String = ""

        ' The bank is always written as B0, since this device has a single output bank.
        postcmd = "PULSE" & i_pulse_nr.ToString & "SB0O" & i_output_nr.ToString

        'make string of delay + edge + length + edge
        pulse_timing = pulse_timing & "D" & FromIntToHexString(i_delay_ms, 4)
        If (i_is_falling_edge = 0) Then
            pulse_timing = pulse_timing & "R"
        Else
            pulse_timing = pulse_timing & "F"
        End If
        pulse_timing = pulse_timing & (FromIntToHexString(i_length_ms, 4))
        If (i_is_falling_edge = 0) Then
            pulse_timing = pulse_timing & "F"
        Else
            pulse_timing = pulse_timing & "R"
        End If
        pulse_timing = pulse_timing & (FromIntToHexString(0, 4))

        pulse_timing = pulse_timing & "."


        Dim iWaitItem As ClWaitItem = Nothing
        ' For pulse 1 on output 3, the command "PULSE1SB0O3…" expects the reply "PULSE1S=B0O3…"
        ' with the identical timing text.
        ClaimWaitHandle(iWaitItem, "PULSE" & i_pulse_nr.ToString & "S=B0O" & i_output_nr.ToString & pulse_timing)

        PostCommand(postcmd & pulse_timing)

        If WaitReply(iWaitItem) Then
            SendCommand_SetPulseSettings = 1
        Else
            SendCommand_SetPulseSettings = 0
        End If

        iWaitItem.Release()

    End Function

    Public Overrides Function SendCommand_FirePulse(ByVal i_pulse_nr As Integer) As Integer

        Dim iWaitItem As ClWaitItem = Nothing
        ' For example, pulse 2 posts "PULSE2R" and waits for "PULSE2=R".
        ClaimWaitHandle(iWaitItem, "PULSE" & i_pulse_nr.ToString & "=R")
        PostCommand("PULSE" & i_pulse_nr.ToString & "R")

        If WaitReply(iWaitItem) Then
            SendCommand_FirePulse = 1
        Else
            SendCommand_FirePulse = 0
        End If

        iWaitItem.Release()

    End Function

    Public Overrides Function SendCommand_SetFirePulseOnCounterCompare(ByVal i_counter_nr As Integer, ByVal i_enabled As Integer, ByVal i_pulse_nr As Integer) As Integer
        Dim cmd As String
        Dim rpl As String

        'CT<counter_nr>NP<n><addr len data>
        cmd = "CT" & i_counter_nr.ToString & "NP"
        rpl = "CT" & i_counter_nr.ToString & "NP="
        ' An enabled flag of 0 builds "CT0NPD" and expects "CT0NP=D". Any other value builds
        ' "CT0NPE2" for pulse 2 and expects "CT0NP=E2".
        If (i_enabled = 0) Then
            cmd = cmd & "D"
            rpl = rpl & "D"
        Else
            cmd = cmd & "E" & i_pulse_nr.ToString
            rpl = rpl & "E" & i_pulse_nr.ToString
        End If

        Dim iWaitItem As ClWaitItem = Nothing
        ClaimWaitHandle(iWaitItem, rpl)
        PostCommand(cmd)

        If WaitReply(iWaitItem) Then
            SendCommand_SetFirePulseOnCounterCompare = 1
        Else
            SendCommand_SetFirePulseOnCounterCompare = 0
        End If

        iWaitItem.Release()
    End Function

End Class
