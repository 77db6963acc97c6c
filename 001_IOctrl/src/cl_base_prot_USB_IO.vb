' Sends line-based ASCII commands to an I/O device through the D2XX_mod calls on
' my_base.m_comm_handle and matches the device's replies to the threads waiting for them. The
' constructor builds a pool of ClWaitItem slots and starts a background reader that collects bytes
' into CR/LF-terminated messages. Each message first goes to HandleBaseMessage, which logs it,
' strips event time stamps, handles DIAG= and VER= and passes anything else to the overridable
' HandleMessage. It then goes to NotifyReplyWaiters. A command follows the order ClaimWaitHandle
' with the expected text, PostCommand, WaitReply, Release. ClIoCtrlData holds the decoded device
' state and calls the digital-input change handlers.
Option Strict Off
Option Explicit On 

Imports System.Threading

''' <summary>
''' interface class to to control i_o devices
''' </summary>
''' <remarks></remarks>
Public MustInherit Class cl_base_prot_USB_IO
   ''' <summary>
   ''' Bank, counter and pulse counts; nr_counters sizes the time stamp arrays in HandleBaseMessage
   ''' and caps the number of "@" fields HandleTimeStamps reads.
   ''' </summary>
   Public nr_dig_in_banks As Integer = 1
   Public nr_dig_out_banks As Integer = 1
   Public nr_counters As Integer = 2
   Public nr_pulses As Integer = 3
   Protected io_ctrl_data As ClIoCtrlData
   Protected my_base As Cl_IO_ctrl
   ''' <summary>
   ''' Set only after the reader's 100 ms start delay; PostCommand spins on it, so no command goes
   ''' out before something is reading replies.
   ''' </summary>
   Public m_handle_incoming_running As Boolean = False 'used to determine when thread is started and subroutines may be called
   ''' <summary>
   ''' Checked once per reader loop pass; when set, the loop exits and the running flag drops back
   ''' to False.
   ''' </summary>
   Public m_request_close_comm As Boolean = False 'set this to request the thread handling incoming commands to end
   Private Thread_HandleIncoming As Thread 'thread that handles incoming data

   Private Declare Function QueryPerformanceCounter Lib "Kernel32" (ByRef X As Long) As Short
   Private Declare Function QueryPerformanceFrequency Lib "Kernel32" (ByRef X As Long) As Short
   Private Declare Function timeGetTime Lib "winmm.dll" () As Int32
   Private Declare Function timeBeginPeriod Lib "winmm.dll" (ByVal uPeriod As Int32) As Int32
   Private Declare Function timeEndPeriod Lib "winmm.dll" (ByVal uPeriod As Int32) As Int32


   ''' <summary>
   ''' One pool slot: occupied marks it claimed, wait_text holds the expected replies not yet seen,
   ''' and wait_event is set once all of them have arrived.
   ''' </summary>
   Public Class ClWaitItem
      Public wait_event As New System.Threading.AutoResetEvent(False)
      Public occupied As Boolean
      Public timer As New cl_timeout_timer
      Public wait_text As New ArrayList

      Public Sub AddReplyText(ByVal i_text As String)
         SyncLock (wait_text)
            wait_text.Add(i_text)
         End SyncLock
      End Sub
      Public Sub Release()
         SyncLock (wait_text)
            wait_text.Clear()
            occupied = False
         End SyncLock
      End Sub
      ''' <summary>
      ''' Compares the reply against each pending pattern from the reply's first character, so a
      ''' pattern matches a prefix and extra trailing characters are allowed. Only the first
      ''' matching pattern is removed per reply. Returns True and sets the event once the list is
      ''' empty. Example: pending {"RESSRC=~"}, reply "RESSRC=02" matches, the list empties, and the
      ''' waiter wakes.
      ''' </summary>
      Public Function MatchWaitString(ByVal i_reply As String) As Boolean
         Dim i, k As Integer
         Dim wait_text_item As String

         SyncLock (wait_text)
            'check for occurance of wait_text in i_reply
            Dim match As Boolean
            For i = 0 To wait_text.Count - 1
               wait_text_item = wait_text.Item(i)
               ' A reply shorter than the expected text does not match it.
               match = (i_reply.Length >= wait_text_item.Length)
               If (match) Then
                  For k = 0 To wait_text_item.Length - 1
                     If (wait_text_item.Substring(k, 1) <> i_reply.Substring(k, 1)) Then
                        ' Wildcards only act where characters differ: "~" accepts the rest of the
                        ' reply, and "*" accepts any single character and continues. The reply
                        ' must still be at least as long as the pattern, so "RESSRC=" alone does
                        ' not match "RESSRC=~".
                        If (wait_text_item.Substring(k, 1) = "~") Then
                           match = True
                           Exit For
                        ElseIf (wait_text_item.Substring(k, 1) <> "*") Then
                           match = False
                           Exit For
                        End If
                     End If
                  Next
               End If
               If (match) Then
                  If (wait_text.Count > 0) Then
                     wait_text.RemoveAt(i)
                  End If
                  Exit For
               End If
            Next
            ' A claimed slot with no text at all also reaches this line, so any incoming message
            ' signals it.
            If (wait_text.Count = 0) Then
               wait_event.Set()
               Return True 'do not keep item and exit sub
            End If
         End SyncLock
         Return False
      End Function
   End Class
   Private Const MaxWaitItems As Integer = 50
   ''' <summary>
   ''' The array bound is MaxWaitItems, so the pool has 51 slots (0 to 50), all of them filled in
   ''' the constructor.
   ''' </summary>
   Friend m_wait_item(MaxWaitItems) As ClWaitItem
   ''' <summary>
   ''' Per expected reply: WaitReply multiplies it by the number of texts still pending.
   ''' </summary>
   Friend m_reply_timeout As Integer = 300000 'ms
   ''' <summary>
   ''' Serialises device writes so commands from different threads are not interleaved on the wire.
   ''' </summary>
   Private m_mutex_post_command As New Object


   ''' <summary>
   ''' Acquires a wait item from the pool of available wait items and adds the expected reply text
   ''' </summary>
   ''' <returns>True when a wait item was acquired</returns>
   ''' <remarks></remarks>
   Public Function ClaimWaitHandle(ByRef o_wait_item As ClWaitItem, ByVal i_wait_text As String) As Boolean
      Dim is_ok As Boolean
      is_ok = ClaimWaitHandle(o_wait_item)
      If (Not is_ok) Then Return False
      ' The text must be added before PostCommand. A claimed slot with an empty list is signalled
      ' by the next non-empty message, whatever it is.
      o_wait_item.AddReplyText(i_wait_text)
      Return is_ok
   End Function

   ''' <summary>
   ''' Claims the first free slot under that slot's lock, so two callers can never take the same
   ''' one. If all 51 are taken, it polls every 1 ms until one is released, so it blocks rather than
   ''' returning False.
   ''' </summary>
   Public Function ClaimWaitHandle(ByRef o_wait_item As ClWaitItem) As Boolean
      Dim n As Integer
SEARCH:
      For n = 0 To MaxWaitItems
         SyncLock (m_wait_item(n))
            If (Not m_wait_item(n).occupied) Then
               m_wait_item(n).occupied = True
               o_wait_item = m_wait_item(n)
               Return True
            End If
         End SyncLock
      Next
      Thread.Sleep(1)
      GoTo SEARCH
   End Function

   Public Function WaitReply(ByRef handle As ClWaitItem) As Boolean
      Dim reply_timeout_total As Integer
      Dim wait_string As String = ""
      Dim k As Integer

      ' Example: one pending text gives 300000 ms, and two give 600000 ms. The count is taken at
      ' this moment, so texts already matched do not extend the wait.
      reply_timeout_total = m_reply_timeout * handle.wait_text.Count
      handle.timer.StartMs(reply_timeout_total)
      ' The event is an AutoResetEvent, so a reply that arrived before this call leaves it
      ' signalled and WaitOne returns at once.
      Dim reply_ok As Boolean = handle.wait_event.WaitOne(reply_timeout_total, False)
      ' The elapsed time is added to my_base.stats whether or not the wait succeeded.
      my_base.stats.AddSample(handle.timer.Elapsed())
      If (Not reply_ok) Then
         SyncLock (handle.wait_text)
            If (handle.wait_text.Count > 0) Then
               wait_string = "WaitReply timeout (" & handle.timer.Elapsed().ToString & "ms) waiting for: "
               For k = 0 To handle.wait_text.Count - 1
                  If k <> 0 Then wait_string += ", "
                  wait_string += CStr(handle.wait_text.Item(k))
               Next
            End If
         End SyncLock
         my_base.AddDiagText(wait_string & vbCrLf, Cl_IO_ctrl.enum_diags_level.standard)
      End If
      Return reply_ok
   End Function
   ''' <summary>
   ''' Sends the reply to all threads that are occupying a wait_item
   ''' </summary>
   ''' <param name="i_reply">reply received from device</param>
   ''' <remarks>Should be called by the thread handling messages coming in from the device</remarks>
   Public Sub NotifyReplyWaiters(ByVal i_reply As String)
      ' A CR LF pair makes the reader produce an empty message after the CR; it is dropped here.
      If i_reply = "" Then Exit Sub
      Dim i As Integer
      ' Only claimed items get the reply: a free item waits for nothing and would match anything.
      For i = 0 To m_wait_item.Length - 1
         SyncLock (m_wait_item(i))
            ' Each occupied slot gets the same reply, so several waiters can all be satisfied by
            ' one message. Patterns see the raw message, including a leading "!" and any "@" time
            ' stamps.
            If m_wait_item(i).occupied Then m_wait_item(i).MatchWaitString(i_reply)
         End SyncLock
      Next
   End Sub

   Friend Function DecodeHexDataToByteArray(ByVal i_msg As String, ByRef o_data() As Byte, ByVal i_nr_banks As Integer) As Boolean
      ' Two hex digits per bank, with the first pair stored at the highest index. Example: "A1B2"
      ' with 2 banks gives o_data(1)=&HA1 and o_data(0)=&HB2.
      If (i_msg.Length <> 2 * i_nr_banks) Then
         Return False
      End If
      For i As Integer = i_nr_banks - 1 To 0 Step -1
         Try
            o_data(i) = CByte("&H" + i_msg.Substring(0, 2))
         Catch ex As Exception
            ' Banks already written before the bad pair keep their new values.
            Return False
         End Try
         i_msg = i_msg.Substring(2)
      Next
      Return True
   End Function

   Friend Sub DecodeHexDataToInt(ByVal i_msg As String, ByRef o_data As Integer, ByVal i_expected_digits As Integer)
      ' On a length mismatch o_data keeps its previous value; invalid hex digits make CInt throw
      ' to the caller.
      If (i_msg.Length <> i_expected_digits) Then
         Exit Sub
      End If
      o_data = CInt("&H" + i_msg.Substring(0, i_expected_digits))
   End Sub

   Friend Function FromByteArrayToHexString(ByRef i_data() As Byte, ByVal i_nr_banks As Integer) As String
      Dim i As Integer
      Dim s As String = ""
      For i = 0 To i_nr_banks - 1
         ' Each byte is prepended, so index 0 ends up rightmost, mirroring
         ' DecodeHexDataToByteArray. Example: {&HB2, &HA1} gives "A1B2"; a byte &H5 becomes "05".
         s = Hex(i_data(i)) + s
         If (i_data(i) < &H10) Then s = "0" + s
      Next
      Return s
   End Function

   Friend Function FromIntToHexString(ByVal i_data As Integer, ByVal i_nr_output_chars As Integer) As String
      Dim s As String = Hex(i_data)
      ' Left-pads with zeros, so 255 at width 4 gives "00FF". A width shorter than the hex text
      ' gives a negative count, and the String constructor throws.
      s = (New String("0"c, i_nr_output_chars - s.Length)) + s
      Return s
   End Function

   Public MustOverride Sub getProperties(ByRef oProps As IO_Ctrl_properties)

  ''' <summary>
  ''' Fills the 51 slots and starts the reader. The thread starts inside the base constructor, so it
  ''' begins before any derived constructor body runs.
  ''' </summary>
  Public Sub New(ByRef i_my_base As Cl_IO_ctrl, ByRef i_IO_ctrl_data As ClIoCtrlData)
      Dim n As Integer
      my_base = i_my_base
      io_ctrl_data = i_IO_ctrl_data
      For n = 0 To MaxWaitItems
         m_wait_item(n) = New ClWaitItem
         m_wait_item(n).occupied = False
      Next
      Thread_HandleIncoming = New Thread(AddressOf Me.HandleIncoming)
      Thread_HandleIncoming.IsBackground = True
      Thread_HandleIncoming.Name = "USB IO handle incoming"
      ' As a background thread it does not keep the process alive. Highest priority keeps the 1 ms
      ' polling loop responsive.
      Thread_HandleIncoming.Priority = ThreadPriority.Highest
      Thread_HandleIncoming.Start()
   End Sub

   Public Sub Close()
      ' Aborting skips the flag reset at the end of HandleIncoming, so m_handle_incoming_running
      ' stays True afterwards.
      Thread_HandleIncoming.Abort()
   End Sub

   ''' <summary>
   ''' thread that handles incoming data (started by the constructor)
   ''' </summary>
   ''' <remarks></remarks>
   Public Sub HandleIncoming()
      Dim i_str As String
      Dim my_msg As New System.Text.StringBuilder("", 100)
      Dim _byte(3) As Byte
      Dim nr_bytes_in_q As Integer

      ' Delay before the running flag is set; PostCommand callers wait out this time.
      Thread.Sleep(100)

      m_handle_incoming_running = True
      Do
         If (m_request_close_comm) Then Exit Do

         ' Polls the receive queue, sleeping 1 ms between empty checks.
         D2XX_mod.FT_GetQueueStatus(my_base.m_comm_handle, nr_bytes_in_q)
         If (nr_bytes_in_q > 0) Then
            ' Requests a single byte into _byte(0). The decoded string covers all four buffer
            ' bytes, but only its first character is used.
            D2XX_mod.FT_Read(my_base.m_comm_handle, _byte, 1, nr_bytes_in_q)
            i_str = New String(System.Text.Encoding.ASCII.GetChars(_byte))

            ' Bytes 128 and above are dropped and never reach a message.
            If (_byte(0) < 128) Then
               ' Either CR or LF ends a message, so the text before it is dispatched and the
               ' builder is replaced.
               If (i_str.Substring(0, 1) = vbCr Or i_str.Substring(0, 1) = vbLf) Then
                  'end of message detected
                  Dim msg_string As String
                  msg_string = my_msg.ToString
                  ' Base and derived handling runs first, so state decoded from a reply is already
                  ' stored when NotifyReplyWaiters wakes the waiting thread.
                  HandleBaseMessage(msg_string)
                  NotifyReplyWaiters(msg_string)
                  my_msg = New System.Text.StringBuilder("", 100)
               Else
                  my_msg.Append(i_str.Substring(0, 1))
               End If
            Else
               'non-ascii char found! ignore
            End If

         Else
            'wait for next byte of reply
            Thread.Sleep(1)
         End If

      Loop
      m_handle_incoming_running = False
   End Sub

   ''' <summary>
   ''' handles all incoming replies that are protocol independent
   ''' </summary>
   ''' <param name="i_msg"></param>
   ''' <remarks></remarks>
   Overridable Sub HandleBaseMessage(ByVal i_msg As String)
    
      ' Only the millisecond part (0 to 999) of the current time prefixes the log line.
      my_base.AddDiagText(Date.Now.Millisecond.ToString & ": recvd: " & i_msg & vbCrLf, Cl_IO_ctrl.enum_diags_level.low)
      ' HandleMessage parses events and their time stamps itself, so it gets the message whole.
      Dim received_msg As String = i_msg

      Dim is_event As Boolean = False
      Dim time_stamp(nr_counters - 1) As Integer
      Dim time_stamp_found(nr_counters - 1) As Boolean

      If (i_msg.IndexOf(Chr(&HFF)) = 0) Then
         my_base.AddDiagText("found error! : " & i_msg & vbCrLf, Cl_IO_ctrl.enum_diags_level.standard)
      End If

      'is the message an event?
      If (i_msg.IndexOf("!") = 0) Then
         my_base.AddDiagText("is event" & vbCrLf, Cl_IO_ctrl.enum_diags_level.low)
         is_event = True
         ' After the "!" is removed, HandleTimeStamps also cuts off everything from "@", leaving
         ' only the event payload in i_msg.
         i_msg = i_msg.Substring(1)
         'look for time stamps
         HandleTimeStamps(i_msg, time_stamp, time_stamp_found)
      End If

      ' An event made up only of time stamps has nothing left to dispatch.
      If (i_msg = "") Then 'just TimeStamps

      ElseIf (i_msg.IndexOf("DIAG=") = 0) Then
         my_base.AddDiagText(i_msg.Substring("DIAG=".Length), Cl_IO_ctrl.enum_diags_level.standard)
      ElseIf (i_msg.IndexOf("VER=") = 0) Then
         ' Stored as text for FwVersionOlderThan to compare later.
         io_ctrl_data.FwVersionString = i_msg.Substring(4, i_msg.Length - 4)
      Else
         ' This includes the reset source (RESSRC=), which the protocol class decodes in its own
         ' bit layout.
         If (False = HandleMessage(received_msg)) Then
            my_base.AddDiagText("unknown response: " & i_msg & vbCrLf, Cl_IO_ctrl.enum_diags_level.standard)
         End If
      End If
   End Sub

   ''' <summary>
   ''' Parses the tail after the first "@" as "&amp;"-separated fields. Example, with counter
   ''' nr_bytes of 4: "IN=05@CT0=0000001A&amp;CT1=00000020" sets stamp 0 to 26 and stamp 1 to 32,
   ''' both flagged, and returns io_msg as "IN=05". All stamps and flags are reset to 0 and False
   ''' first.
   ''' </summary>
   Public Sub HandleTimeStamps(ByRef io_msg As String, ByRef o_time_stamp() As Integer, ByRef o_time_stamp_found() As Boolean)
      Dim i, first_found, last_found, next_found, substring_length, substring_nr As Integer
      Dim substring As String
      'look for time stamps
      first_found = 0
      last_found = 0
      next_found = 0
      substring_length = 0
      For i = 0 To nr_counters - 1
         o_time_stamp(i) = 0
         o_time_stamp_found(i) = False
      Next
      ' Without an "@", io_msg is returned unchanged and every stamp stays 0.
      first_found = io_msg.IndexOf("@")
      last_found = first_found + 1
      If (first_found >= 0) Then
         For i = 0 To nr_counters - 1
            ' Any bad field (a non-digit counter number, an out-of-range index or bad hex) is
            ' silently skipped.
            Try
               next_found = io_msg.IndexOf("&", last_found)
               If (next_found >= 0) Then
                  substring_length = next_found - last_found
               Else
                  substring_length = io_msg.Length - last_found
               End If
               substring = io_msg.Substring(last_found, substring_length)
               ' Fields not starting with "CT" are ignored. The character after the counter digit
               ' is skipped, and the hex starts at position 4.
               If (0 = substring.IndexOf("CT")) Then
                  substring_nr = CInt(substring.Substring(2, 1))
                  o_time_stamp_found(substring_nr) = True
                  ' The number of hex digits is twice the counter's nr_bytes. The stamp and its flag
                  ' are stored at the counter's own index, not at the field position.
                  DecodeHexDataToInt(substring.Substring(4), o_time_stamp(substring_nr), io_ctrl_data.counter(substring_nr).nr_bytes * 2)
                  ' If the hex length does not match, the stamp stays 0 and that 0 is still
                  ' written into the counter value.
                  io_ctrl_data.counter(substring_nr).value = o_time_stamp(substring_nr) 're-sync the value send with time_stamp
               End If
            Catch ex As Exception
            End Try
            ' The next field starts just after the "&". When no "&" is left, the last field ran to
            ' the end of the message and the loop stops.
            last_found = next_found + 1
            If (next_found < 0) Then Exit For
         Next
         'remove timestamps from data
         io_msg = io_msg.Substring(0, first_found)
      End If
   End Sub

   ''' <summary>
   ''' function to be overridden for class specific replies
   ''' </summary>
   ''' <param name="i_msg"></param>
   ''' <returns>True if reply was recognised</returns>
   ''' <remarks></remarks>
   Overridable Function HandleMessage(ByVal i_msg As String) As Boolean
      ' The base class recognises nothing, so every non-base message is logged as an unknown
      ' response.
      Return False
   End Function

   ''' <summary>
   ''' sends command to I/O device
   ''' </summary>
   ''' <param name="i_command"></param>
   ''' <remarks></remarks>
   Public Sub PostCommand(ByVal i_command As String)
      ' Polls every 10 ms until the reader is running, so a reply to this command cannot arrive
      ' unread.
      While (Not m_handle_incoming_running)
         Thread.Sleep(10)
      End While

      Dim ftStatus As D2XX_mod.FT_STATUS
      Dim SendStr As String
      Dim bytes_sent As Integer

      SyncLock (m_mutex_post_command)
         my_base.AddDiagText("post cmd: " & i_command & vbCrLf, Cl_IO_ctrl.enum_diags_level.low)

         ' The device expects a CR after each command, matching the reader's own line terminator.
         SendStr = i_command & vbCr
         ftStatus = D2XX_mod.FT_Write(my_base.m_comm_handle, SendStr, SendStr.Length, bytes_sent)
         ' A failed write is only logged. The caller is not told, so its WaitReply will end in a
         ' timeout.
         If (ftStatus <> D2XX_mod.FT_STATUS.FT_OK) Then
            my_base.AddDiagText("post cmd: unable to send: " & ftStatus.ToString & vbCrLf, Cl_IO_ctrl.enum_diags_level.high)
         End If

      End SyncLock

   End Sub

#Region "base commands, derived commands should override these functions!"
   Public Overridable Function SendCommand_GetFirmwareVersionText() As Integer 
      Return False
   End Function
   ''' <summary>
   ''' Returns 1 when a reply arrives and 0 on timeout. The reply itself is decoded by HandleMessage
   ''' before this thread wakes.
   ''' </summary>
   Public Overridable Function SendCommand_ResetSourceGet() As Integer
      Dim iRes As Integer
      Dim wait_item As ClWaitItem = Nothing
      ' The pattern accepts "RESSRC=" followed by at least one more character.
      ClaimWaitHandle(wait_item, "RESSRC=~")
      PostCommand("RESSRCGET")
      If (WaitReply(wait_item)) Then 
         iRes = 1
      Else
         iRes = 0
      End If
      ' Release runs after a timeout as well, otherwise the slot would stay claimed for good.
      wait_item.Release()
      Return iRes
   End Function
   Public Overridable Function SendCommand_ResetSourceClear() As Integer
      Dim iRes As Integer
      Dim wait_item As ClWaitItem = Nothing
      ' The match is prefix-based, so any reply beginning with these 10 characters counts.
      ClaimWaitHandle(wait_item, "RESSRC=CLR")
      PostCommand("RESSRCCLR")
      If (WaitReply(wait_item)) Then 
         iRes = 1
      Else
         iRes = 0
      End If
      wait_item.Release()
      Return iRes
   End Function
   ''' <summary>
   ''' Overrides without a body return 0, the Integer default, the same value the reset-source
   ''' commands give on a timeout.
   ''' </summary>
   Public Overridable Function SendCommand_RetreiveAllData(ByVal i_also_settings As Boolean) As Integer
   End Function 
   Public Overridable Function SendCommand_GetDigInputs() As Integer
   End Function
   Public Overridable Function SendCommand_SetDigInputNotify() As Integer
   End Function
   Public Overridable Function SendCommand_GetDigOutputs() As Integer
   End Function
   Public Overridable Function SendCommand_SetDigOutputs() As Integer
   End Function
   Public Overridable Function SendCommand_GetSampleSpeed() As Integer
   End Function
   Public Overridable Function SendCommand_SetCounterNotifyDigInputs(ByVal i_counter_nr As Integer) As Integer

   End Function
   Public Overridable Function SendCommand_SetCounterNotifyValue(ByVal i_counter_nr As Integer) As Integer

   End Function
   Public Overridable Function SendCommand_GetCounterValue(ByVal i_counter_nr As Integer) As Integer

   End Function
   Public Overridable Function SendCommand_SetCounterValue(ByVal i_counter_nr As Integer) As Integer

   End Function
   Public Overridable Function SendCommand_SetPulseSettings(ByVal i_pulse_nr As Integer, ByVal i_output_bank As Integer, ByVal i_output_nr As Integer, ByVal i_is_falling_edge As Integer, ByVal i_delay_ms As Integer, ByVal i_length_ms As Integer) As Integer

   End Function
   Public Overridable Function SendCommand_FirePulse(ByVal i_pulse_nr As Integer) As Integer

   End Function
   Public Overridable Function SendCommand_SetFirePulseOnCounterCompare(ByVal i_counter_nr As Integer, ByVal i_enabled As Integer, ByVal i_pulse_nr As Integer) As Integer

   End Function
#End Region

   ''' <summary>
   ''' Returns True when the stored firmware version is lower than iVersion. Both strings are split
   ''' on "." into at most four numbers; a fifth part would overflow the arrays and throw. Example:
   ''' stored "1.2.10" against "1.3" gives [1,2,10] and [1,3,0], and 2 &lt; 3 returns True. Before
   ''' any VER= reply the stored value is "0.0.0".
   ''' </summary>
   Public Function FwVersionOlderThan(ByRef iVersion As String) As Boolean
      Dim pos As Integer
      Dim i As Integer
      Dim ver1 As String
      Dim ver2 As String
      Dim ver_values1(3) As Integer
      Dim ver_values2(3) As Integer


      pos = 0
      i = 0

      ver1 = String.Copy(io_ctrl_data.FwVersionString)
      ver2 = String.Copy(iVersion)

      'convert version to integers
      pos = 0
      i = 0
      Do
         pos = ver1.IndexOf(Chr(46)) '.
         If (pos >= 0) Then
            ' Val reads leading digits and gives 0 for non-numeric text, so "1a" counts as 1.
            ver_values1(i) = Val(ver1.Substring(0, pos))
            ver1 = ver1.Substring(pos + 1, ver1.Length - pos - 1)
            i += 1
         End If
      Loop While (pos >= 0)
      ver_values1(i) = Val(ver1)
      pos = 0
      i = 0
      Do
         pos = ver2.IndexOf(Chr(46)) '.
         If (pos >= 0) Then
            ver_values2(i) = Val(ver2.Substring(0, pos))
            ver2 = ver2.Substring(pos + 1, ver2.Length - pos - 1)
            i += 1
         End If
      Loop While (pos >= 0)
      ver_values2(i) = Val(ver2)

      'check which version is older
      For i = 0 To 2
         ' Only the first three numbers are compared; the first one that differs decides.
         If (ver_values1(i) < ver_values2(i)) Then Return True
         If (ver_values1(i) > ver_values2(i)) Then Return False
      Next

      ' Equal versions are not older.
      Return False
   End Function


End Class 'END cl_base_prot_USB_IO



''' <summary>
''' Device state shared by the protocol classes: the input and output banks, the counters and the
''' event handler tables. Its arrays are sized outside this class.
''' </summary>
Public Class ClIoCtrlData
   Public dig_input_bank() As Byte
   Public dig_input_bank_previous() As Byte
   Public dig_input_notify() As Byte
   Public dig_output_bank() As Byte
   Public counter() As IO_Ctrl_timer
   Public samples_per_second As Integer
   Public event_timer_value() As StrTimerValueEvent
   Public event_input_change() As StrInputChangeEvent
   Public event_any_dig_input_change As StrAnyInputChangeEvent
   Public FwVersionString As String = "0.0.0"
   Public RebootSource As eRebootSource

   ''' <summary>
   ''' Fires the per-bit handlers for inputs whose state changed and then the handler for any
   ''' change. event_input_change needs at least 8 entries per input bank.
   ''' </summary>
   Public Sub HandlerDigInputChange(ByRef i_time_stamp() As Integer, ByRef i_stamp_present() As Boolean)
      Dim change_bits(dig_input_bank.Length - 1) As Byte
      Dim byte_nr As Integer
      Dim bit_value As Integer
      Dim bit_state, bit_change As Integer
      Dim bit_nr As Integer
      Dim is_first_callback As Boolean = False

      ' On the first call, or after the bank count changes, the previous state is all zeros, so
      ' every set bit counts as changed.
      If (dig_input_bank_previous Is Nothing OrElse dig_input_bank_previous.Length <> dig_input_bank.Length) Then
         ReDim dig_input_bank_previous(dig_input_bank.Length - 1)
         is_first_callback = True
      End If

      Dim callback_event As Boolean
      Dim event_bit_nr As Integer
      event_bit_nr = 0
      For byte_nr = 0 To dig_input_bank.Length - 1
         ' Example: previous &H05 and current &H06 give change &H03. Bit 0 went off (state 0) and
         ' bit 1 went on (state 1), so a to_on handler fires only for bit 1 and a to_off handler
         ' only for bit 0.
         change_bits(byte_nr) = dig_input_bank_previous(byte_nr) Xor dig_input_bank(byte_nr)
         dig_input_bank_previous(byte_nr) = dig_input_bank(byte_nr)
         For bit_nr = 0 To 7
            bit_state = (dig_input_bank(byte_nr) >> (bit_nr And 7)) And &H1
            bit_change = (change_bits(byte_nr) >> (bit_nr And 7)) And &H1
            If (bit_change) Then
               callback_event = False
               ' Handler index is byte_nr * 8 + bit_nr, counted by event_bit_nr across the banks.
               Select Case (event_input_change(event_bit_nr).change_type)
                  Case eInputChange.any_change
                     callback_event = True
                  Case eInputChange.to_on
                     If (bit_state = 1) Then callback_event = True
                  Case eInputChange.to_off
                     If (bit_state = 0) Then callback_event = True
               End Select
            Else
               callback_event = False
            End If
            ' The first call reports every bit that has a handler, whatever its change type, so
            ' handlers learn the initial state.
            If (callback_event Or is_first_callback) Then
               If (event_input_change(event_bit_nr).handler IsNot Nothing) Then
                  event_input_change(event_bit_nr).handler.Invoke(byte_nr, bit_nr, bit_state, i_time_stamp)
               End If
            End If
            event_bit_nr += 1
         Next
      Next

      ' Called on every pass, even when no bit changed, with the current banks and the change
      ' mask.
      If (event_any_dig_input_change.handler IsNot Nothing) Then
         event_any_dig_input_change.handler.Invoke(dig_input_bank, change_bits, i_time_stamp)
      End If
   End Sub
End Class
