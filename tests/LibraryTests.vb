' The library's jobs through Cl_IO_ctrl and FTDI_direct, against the simulated boards.
Public Class LibraryTests

    <Fact>
    Public Sub ListsOnlyTheUsbIoBoards()
        ' Passed as Nothing and filled by ListCompatibleDevices; only the first found entries are
        ' compared, since the array may hold more slots than boards found.
        Dim serials() As String = Nothing
        Dim found As Integer = New Cl_IO_ctrl().ListCompatibleDevices(serials)
        ' Five serials are on the bench, but the silent device is not counted, so the four boards
        ' come back in bench order.
        Assert.Equal(4, found)
        Assert.Equal({BOARD_411, BOARD_301, BOARD_211, BOARD_LEGACY}, serials.Take(found).ToArray())
    End Sub

    <Theory>
    <InlineData(BOARD_411, Cl_IO_ctrl.TypeIoCtrl.USB_IO_411, 1, 2)>
    <InlineData(BOARD_301, Cl_IO_ctrl.TypeIoCtrl.USB_IO_301, 0, 0)>
    <InlineData(BOARD_211, Cl_IO_ctrl.TypeIoCtrl.USB_IO_211, 1, 2)>
    <InlineData(BOARD_LEGACY, Cl_IO_ctrl.TypeIoCtrl.legacy, 1, 2)>
    Public Sub ConnectDetectsTheModel(ByVal serial As String, ByVal model As Cl_IO_ctrl.TypeIoCtrl, ByVal in_banks As Integer, ByVal counters As Integer)
        ' Each row connects one board and checks what Connect read from it: the 301 board reports
        ' no input banks and no counters, the others one bank and two counters.
        Dim controller As New Cl_IO_ctrl
        Try
            Assert.True(controller.Connect(serial))
            Assert.Equal(model, controller.controller_type)
            Assert.Equal(in_banks, controller.Properties.nr_dig_in_banks)
            Assert.Equal(counters, controller.Properties.nr_counters)
            ' The firmware text is already filled once Connect returns, without a separate query.
            Assert.Equal("1.1.2", controller.DeviceFwVersionText)
            ' A second Connect on a controller that is still connected returns False instead of
            ' reopening the board.
            Assert.False(controller.Connect(serial))
        Finally
            controller.Disconnect()
        End Try
    End Sub

    <Fact>
    Public Sub ConnectFailsOnASilentDeviceAndThrowsOnAnUnknownSerial()
        Dim controller As New Cl_IO_ctrl
        ' The silent device opens but never answers, so Connect gives False and leaves the
        ' controller disconnected with the type still unknown.
        Assert.False(controller.Connect(SILENT_DEVICE))
        Assert.False(controller.connected)
        Assert.Equal(Cl_IO_ctrl.TypeIoCtrl.unknown, controller.controller_type)
        ' A serial that is not on the bench is not a failed handshake but an exception.
        Assert.Throws(Of ApplicationException)(Function() controller.Connect("NOSUCH01"))
    End Sub

    <Fact>
    Public Sub DisconnectsAndConnectsAgain()
        Dim controller As Cl_IO_ctrl = ConnectBoard(BOARD_411)
        controller.Disconnect()
        Assert.False(controller.connected)
        ' Once disconnected, a forced read returns 0 rather than throwing.
        Assert.Equal(0, controller.GetDigOutputBank(0, True))
        ' Run on a task so that a hanging poll fails the test after five seconds instead of
        ' blocking it; it must return False when nothing is connected.
        Dim poll As Task(Of Boolean) = Task.Run(Function() controller.RetreiveAllData(False))
        Assert.True(poll.Wait(5000))
        Assert.False(poll.Result)
        Try
            ' The same object can connect again, and a write and read-back of &H81 proves the link
            ' works.
            Assert.True(controller.Connect(BOARD_411))
            controller.SetDigOutputBank(0, &H81, True)
            Assert.Equal(&H81, controller.GetDigOutputBank(0, True))
        Finally
            controller.Disconnect()
        End Try
    End Sub

    <Fact>
    Public Sub DiagnosticsReachTheHandlersByLevelAndAfterAReconnect()
        Dim text As New StringBuilder
        Dim cleared As Integer = 0
        ' The text buffer is locked both here and in has_text, because the library may call the
        ' handler from a thread other than the test's.
        Dim add_text As DlHandleAddDiagsText = Sub(ByRef i_text As String)
                                                   SyncLock text
                                                       text.Append(i_text)
                                                   End SyncLock
                                               End Sub
        Dim has_text As Func(Of String, Boolean) = Function(i_part As String)
                                                       SyncLock text
                                                           Return text.ToString.Contains(i_part)
                                                       End SyncLock
                                                   End Function
        Dim controller As New Cl_IO_ctrl
        ' Registered before Connect, because Connect itself clears the diagnostics text once,
        ' which the count of 1 below checks.
        controller.RegisterHandlerClearDiagsText(Sub() cleared += 1)
        controller.diags_level = Cl_IO_ctrl.enum_diags_level.low
        Try
            Assert.True(controller.Connect(BOARD_211))
            Assert.Equal(1, cleared)
            controller.RegisterHandlerAddDiagsText(add_text)
            controller.GetSampleSpeed(True)
            ' At the low level, each command sent is logged as "post cmd:" with its text, here RS
            ' from GetSampleSpeed.
            Assert.True(WaitUntil(Function() has_text("post cmd: RS")))

            controller.diags_level = Cl_IO_ctrl.enum_diags_level.high
            SyncLock text
                text.Length = 0
            End SyncLock
            controller.GetFirmwareVersionText(True)
            ' The pause gives any text time to arrive, so that the absence of "post cmd" is known
            ' to come from the high level rather than from a slow handler.
            Thread.Sleep(200)
            Assert.False(has_text("post cmd"))

            controller.Disconnect()
            controller.diags_level = Cl_IO_ctrl.enum_diags_level.low
            Assert.True(controller.Connect(BOARD_211))
            ' The handler is registered again after the reconnect, and the same command must log
            ' its text once more.
            controller.RegisterHandlerAddDiagsText(add_text)
            controller.GetSampleSpeed(True)
            Assert.True(WaitUntil(Function() has_text("post cmd: RS")))
        Finally
            controller.Disconnect()
        End Try
    End Sub

    <Fact>
    Public Sub ReadsTheVersions()
        Dim controller As New Cl_IO_ctrl
        ' Before any Connect, the firmware text is empty rather than an error.
        Assert.Equal("", controller.GetFirmwareVersionText(True))
        Try
            Assert.True(controller.Connect(BOARD_211))
            Assert.Equal("1.1.2", controller.GetFirmwareVersionText(True))
            ' False reads the value kept from the last forced read, which must equal the board's
            ' answer.
            Assert.Equal("1.1.2", controller.GetFirmwareVersionText(False))
            ' The API version is a constant of the library and differs from the board's firmware
            ' version.
            Assert.Equal("1.2.0", controller.ApiVersionText)
        Finally
            controller.Disconnect()
        End Try
    End Sub

    ' The only test that clears the 301 board's reset source, which is power-on until then.
    <Fact>
    Public Sub ReadsAndClearsTheResetSource()
        Dim controller As New Cl_IO_ctrl
        Try
            Assert.True(controller.Connect(BOARD_301))
            ' RebootSource is filled at connect; ResetSourceGet(True) asks the board again and
            ' must agree.
            Assert.Equal(eRebootSource.PwrOn, controller.RebootSource)
            Assert.Equal(eRebootSource.PwrOn, controller.ResetSourceGet(True))
            Assert.True(controller.ResetSourceClear())
            ' After ResetSourceClear, the board reports the cleared state, and its text form is
            ' the enum name.
            Assert.Equal(eRebootSource.Clr, controller.ResetSourceGet(True))
            Assert.Equal("Clr", controller.RebootSourceText)
        Finally
            controller.Disconnect()
        End Try
    End Sub

    <Fact>
    Public Sub EveryModelDecodesTheResetSourceBitsInHex()
        Dim controller As New Cl_IO_ctrl
        ' Each protocol class is built directly with the controller and a fresh data object, so
        ' the message parser is tested without a board.
        For Each model As Type In {GetType(Cl_prot_USB_IO_211), GetType(Cl_prot_USB_IO_301), GetType(Cl_prot_USB_IO_411)}
            Dim data As New ClIoCtrlData
            Dim protocol As cl_base_prot_USB_IO = DirectCast(Activator.CreateInstance(model, controller, data), cl_base_prot_USB_IO)
            Try
                protocol.HandleBaseMessage("RESSRC=2")
                Assert.Equal(eRebootSource.ResetButton, data.RebootSource)
                ' "10" is read as hex 0x10, which gives JTAG; read as decimal ten, it would give
                ' another value.
                protocol.HandleBaseMessage("RESSRC=10")
                Assert.Equal(eRebootSource.JTAG, data.RebootSource)
                ' The text CLR is accepted in place of a number and maps to Clr.
                protocol.HandleBaseMessage("RESSRC=CLR")
                Assert.Equal(eRebootSource.Clr, data.RebootSource)
            Finally
                ' Each protocol is closed in Finally, so that a failed assert does not leave it
                ' open before the next model.
                protocol.Close()
            End Try
        Next
    End Sub

    <Fact>
    Public Sub AnOutputSetIsReadBackThroughTheInputs()
        Dim controller As Cl_IO_ctrl = ConnectBoard(BOARD_411)
        Try
            ' On the simulated board, outputs of bank 0 loop back to inputs of bank 0, so output 3
            ' set gives input bank &H08.
            controller.SetDigOutput(0, 3, 1, True)
            Assert.Equal(1, controller.GetDigOutput(0, 3, True))
            Assert.Equal(1, controller.GetDigInput(0, 3, True))
            Assert.Equal(&H8, controller.GetDigInputBank(0, True))
            controller.SetDigOutputBank(0, &HA5, True)
            Assert.Equal(&HA5, controller.GetDigOutputBank(0, True))
            ' &HA5 is 1010 0101, with bit 3 clear, so input 3 now reads 0 while the bank read back
            ' is the whole value.
            Assert.Equal(0, controller.GetDigInput(0, 3, True))
        Finally
            controller.Disconnect()
        End Try
    End Sub

    <Fact>
    Public Sub RetreiveAllDataFetchesInputsOutputsCountersAndSampleSpeed()
        Dim controller As Cl_IO_ctrl = ConnectBoard(BOARD_411)
        Try
            ' &H42 sets bit 6 as well; that rising edge on input 6 is what moves counter 0 to 1.
            controller.SetDigOutputBank(0, &H42, True)
            ' A single RetreiveAllData fills the cache; each later call with False reads that
            ' cache without a new command.
            Assert.True(controller.RetreiveAllData(False))
            Assert.Equal(&H42, controller.GetDigInputBank(0, False))
            Assert.Equal(1, controller.GetDigInput(0, 6, False))
            Assert.Equal(1, controller.GetCounterValue(0, False))
            Assert.Equal(10000, controller.GetSampleSpeed(False))
        Finally
            controller.Disconnect()
        End Try
    End Sub

    <Fact>
    Public Sub InputChangeHandlersFireOnTheirEdges()
        Dim calls As New List(Of String)
        Dim events As Integer = 0
        Dim last_mask As Byte = 0
        Dim record As InputChangeEvent = Sub(i_bank, i_input, i_state, i_stamp)
                                             SyncLock calls
                                                 calls.Add(i_input & ":" & i_state)
                                             End SyncLock
                                         End Sub
        Dim controller As Cl_IO_ctrl = ConnectBoard(BOARD_411)
        Try
            Assert.True(controller.SetHandlerDigInputNotifyChange(0, 1, eInputChange.to_on, record))
            Assert.True(controller.SetHandlerDigInputNotifyChange(0, 2, eInputChange.to_off, record))
            Assert.True(controller.SetHandlerDigInputNotifyChange(0, 3, eInputChange.any_change, record))
            ' The bank handler gets the values and a per-bank mask of the inputs that changed, and
            ' each call adds one to events.
            Assert.True(controller.SetHandlerDigInputNotifyChange(Sub(i_values, i_masks, i_stamp)
                                                                      last_mask = i_masks(0)
                                                                      Interlocked.Increment(events)
                                                                  End Sub))
            ' Bank 1 is refused because the 411 has one input bank, and input 8 because a bank
            ' holds inputs 0 to 7.
            Assert.False(controller.SetHandlerDigInputNotifyChange(1, 3, eInputChange.to_on, record))
            Assert.False(controller.SetHandlerDigInputNotifyChange(0, 8, eInputChange.to_on, record))
            ' Notifications are enabled for all eight inputs of bank 0; the 1 returned means
            ' success.
            Assert.Equal(1, controller.SetNotifyDigInputBank(0, &HFF, True))

            ' The first event calls every handler once with the input's state.
            Dim outputs() As Byte = {&H2, &H6, &H2, &HA, &H2}
            For n As Integer = 0 To outputs.Length - 1
                controller.SetDigOutputBank(0, outputs(n), True)
                Dim expected As Integer = n + 1
                ' Waiting for each event before the next write keeps one event per write, so the
                ' handler calls come in write order.
                Assert.True(WaitUntil(Function() events = expected))
            Next
            ' Trace: &H02 gives the first calls 1:1, 2:0, 3:0; &H06 turns 2 on, which its to_off
            ' handler ignores; &H02 gives 2:0; &H0A gives 3:1; &H02 gives 3:0.
            Assert.Equal({"1:1", "2:0", "3:0", "2:0", "3:1", "3:0"}, calls)
            ' The last step, &H0A to &H02, changes only bit 3, so the mask is &H08.
            Assert.Equal(&H8, last_mask)
        Finally
            controller.Disconnect()
        End Try
    End Sub

    <Fact>
    Public Sub InputEventsCarryTheCounterTimeStamps()
        Dim stamps() As Integer = Nothing
        Dim controller As Cl_IO_ctrl = ConnectBoard(BOARD_411)
        Try
            ' Counter 0 is set to 5 and linked to the input notifications, so an input event
            ' carries counter values as time stamps.
            controller.SetCounterValue(0, 5, True)
            controller.SetCounterNotifyDigInputs(0, 1, True)
            Assert.Equal(1, controller.SetNotifyDigInput(0, 3, 1, True))
            controller.SetHandlerDigInputNotifyChange(0, 3, eInputChange.to_on, Sub(i_bank, i_input, i_state, i_stamp) stamps = i_stamp)
            controller.SetDigOutput(0, 3, 1, True)
            Assert.True(WaitUntil(Function() stamps IsNot Nothing))
            ' Two stamps arrive: 5 from counter 0, and 0 from counter 1, which ConnectBoard
            ' cleared.
            Assert.Equal({5, 0}, stamps)
        Finally
            controller.Disconnect()
        End Try
    End Sub

    <Fact>
    Public Sub CountersCountRisingEdgesAndCanBeSet()
        Dim controller As Cl_IO_ctrl = ConnectBoard(BOARD_411)
        Try
            ' The counter is set to &H1234 and read back; then one rising edge on input 7 adds one
            ' to counter 1 only.
            controller.SetCounterValue(1, &H1234, True)
            Assert.Equal(&H1234, controller.GetCounterValue(1, True))
            controller.SetDigOutput(0, 7, 1, True)
            controller.SetDigOutput(0, 7, 0, True)
            Assert.Equal(&H1235, controller.GetCounterValue(1, True))
            ' Counter 0 counts input 6, which was not touched, so it stays at the 0 that
            ' ConnectBoard set.
            Assert.Equal(0, controller.GetCounterValue(0, True))
        Finally
            controller.Disconnect()
        End Try
    End Sub

    <Fact>
    Public Sub CounterCompareNotifiesAtTheValueOrTheDelta()
        Dim reached As New List(Of Integer)
        Dim controller As Cl_IO_ctrl = ConnectBoard(BOARD_411)
        ' Each loop sets input 6 on and then off, so it adds exactly one rising edge to counter 0.
        Dim count_input_6 As Action(Of Integer) = Sub(i_times As Integer)
                                                      For n As Integer = 1 To i_times
                                                          controller.SetDigOutput(0, 6, 1, True)
                                                          controller.SetDigOutput(0, 6, 0, True)
                                                      Next
                                                  End Sub
        Try
            Assert.True(controller.SetHandlerCounterNotifyValue(0, Sub(i_counter, i_value)
                                                                       SyncLock reached
                                                                           reached.Add(i_value)
                                                                       End SyncLock
                                                                   End Sub))
            ' Only counters 0 and 1 exist on the 411, so counter 2 is refused.
            Assert.False(controller.SetHandlerCounterNotifyValue(2, Nothing))
            ' The reply to the compare value must be recognised, or this waits for minutes.
            Assert.True(Task.Run(Sub() controller.SetCounterNotifyValue(0, eNotifyValue.value, 3, True)).Wait(5000))
            ' With mode value, the compare value read back is the 3 given, and three edges make
            ' the handler report 3.
            Assert.Equal(3, controller.GetCounterNotifyValue(0))
            count_input_6(3)
            Assert.True(WaitUntil(Function() reached.Count = 1))
            Assert.Equal(3, reached(0))

            controller.SetCounterNotifyValue(0, eNotifyValue.delta, 2, True)
            ' With mode delta, the 2 is added to the current count of 3, so the compare value
            ' becomes 5, reached after two more edges.
            Assert.Equal(5, controller.GetCounterNotifyValue(0))
            count_input_6(2)
            Assert.True(WaitUntil(Function() reached.Count = 2))
            Assert.Equal(5, reached(1))

            controller.SetCounterNotifyValue(0, eNotifyValue.off, 0, True)
            controller.SetCounterValue(0, 0, True)
            ' With notification off, five edges from a counter reset to 0 must bring no call; the
            ' pause lets a wrong call show up before the count is checked.
            count_input_6(5)
            Thread.Sleep(200)
            Assert.Equal(2, reached.Count)
        Finally
            controller.Disconnect()
        End Try
    End Sub

    <Fact>
    Public Sub ACommandAfterAnEventWaitsForItsOwnReply()
        Dim reached As New ManualResetEvent(False)
        Dim controller As Cl_IO_ctrl = ConnectBoard(BOARD_411)
        Try
            controller.SetHandlerCounterNotifyValue(0, Sub(i_counter, i_value) reached.Set())
            controller.SetCounterNotifyValue(0, eNotifyValue.value, 1, True)
            ' The read first confirms input bank 0 is clear, so the next write gives the single
            ' rising edge on input 6 that reaches the compare value 1.
            Assert.Equal(0, controller.GetDigInputBank(0, True))
            controller.SetDigOutputBank(0, &H40, True)
            Assert.True(reached.WaitOne(2000))
            Thread.Sleep(100)
            ' The event message arrives unasked between commands, and this read must still return
            ' its own DI reply of &H40 rather than take the event for it.
            Assert.Equal(&H40, controller.GetDigInputBank(0, True))
        Finally
            controller.Disconnect()
        End Try

        ' A reply shorter than the expected text is not it.
        Dim item As New cl_base_prot_USB_IO.ClWaitItem
        item.AddReplyText("VER=*****")
        ' The asterisks accept any character, but "!DI=08" is shorter than the expected text, so
        ' it must not be taken as the VER reply.
        Assert.False(item.MatchWaitString("!DI=08"))
        Assert.True(item.MatchWaitString("VER=1.1.2"))
    End Sub

    <Fact>
    Public Sub PulsesDriveTheirOutputAfterTheirDelay()
        Dim controller As Cl_IO_ctrl = ConnectBoard(BOARD_411)
        Dim input As Func(Of Integer, Integer) = Function(i_nr As Integer) controller.GetDigInput(0, i_nr, True)
        Try
            ' Arguments are pulse, bank, output, level, delay and length; both calls return 1 on
            ' success.
            Assert.Equal(1, controller.ConfigurePulse(0, 0, 4, 0, 300, 300))
            Assert.Equal(1, controller.FirePulse(0))
            ' Right after FirePulse the 300 delay has not passed yet, so output 4 is still off; it
            ' then goes on and back off.
            Assert.Equal(0, input(4))
            Assert.True(WaitUntil(Function() input(4) = 1))
            Assert.True(WaitUntil(Function() input(4) = 0))

            ' active low, on an output that is on
            controller.SetDigOutput(0, 5, 1, True)
            ' With level 1 and no delay, the output that is on drops to 0 for the pulse and
            ' returns to 1.
            controller.ConfigurePulse(1, 0, 5, 1, 0, 300)
            controller.FirePulse(1)
            Assert.True(WaitUntil(Function() input(5) = 0))
            Assert.True(WaitUntil(Function() input(5) = 1))

            ' fired by counter 1 reaching its compare value
            controller.ConfigurePulse(2, 0, 4, 0, 0, 300)
            controller.SetCounterNotifyValue(1, eNotifyValue.value, 1, True)
            ' Counter 1, with compare value 1, is linked to pulse 2; the one rising edge on input
            ' 7 then fires the pulse on output 4.
            Assert.Equal(1, controller.SetFirePulseOnCounterCompare(1, 1, 2))
            controller.SetDigOutput(0, 7, 1, True)
            Assert.True(WaitUntil(Function() input(4) = 1))
            Assert.True(WaitUntil(Function() input(4) = 0))
        Finally
            controller.Disconnect()
        End Try
    End Sub

    <Fact>
    Public Sub ReadsTheSampleSpeed()
        Dim controller As New Cl_IO_ctrl
        Try
            Assert.True(controller.Connect(BOARD_211))
            ' The 211 reports 10000, the same sample speed as the 411 in the poll test.
            Assert.Equal(10000, controller.GetSampleSpeed(True))
        Finally
            controller.Disconnect()
        End Try
    End Sub

    <Fact>
    Public Sub StatisticsFollowTheRepliesAndReset()
        Dim controller As New Cl_IO_ctrl
        Try
            Assert.True(controller.Connect(BOARD_211))
            controller.stats.reset()
            ' After reset, every statistic is zero until a reply is measured.
            Assert.Equal(0.0, controller.stats.max)
            For n As Integer = 1 To 5
                controller.GetSampleSpeed(True)
            Next
            ' Five timed replies must give an average between the smallest and largest time, and a
            ' max below 1000 in the statistics' own unit.
            Assert.InRange(controller.stats.average, controller.stats.min, controller.stats.max)
            Assert.InRange(controller.stats.max, 0.0, 1000.0)
            controller.stats.reset()
            Assert.Equal({0.0, 0.0, 0.0}, {controller.stats.min, controller.stats.average, controller.stats.max})
        Finally
            controller.Disconnect()
        End Try
    End Sub

    <Fact>
    Public Sub TheRawPortWritesReadsAndLoopsTheModemLinesBack()
        Dim port As New FTDI_direct
        Dim data() As Byte = Nothing
        port.USB_Serial = BOARD_211
        ' Line settings given before Open must be read back unchanged once the port is open.
        port.DataBit = 7
        port.Parity = FTDI_direct.DataParity.Parity_Even
        port.StopBit = FTDI_direct.DataStopBit.StopBit_2
        port.Open()
        Try
            Assert.True(port.IsOpen)
            Assert.Equal(7, port.DataBit)
            Assert.Equal(FTDI_direct.DataParity.Parity_Even, port.Parity)
            Assert.Equal(FTDI_direct.DataStopBit.StopBit_2, port.StopBit)
            port.BaudRate = 115200
            port.ReadTimeout = 500

            ' Write returns the bytes sent: three letters and the carriage return make 4.
            Assert.Equal(4, port.Write("VER" & vbCr))
            ' The reply "VER=1.1.2" and CR LF is 9 plus 2, so 11 bytes.
            Assert.Equal(11, port.Read(11, data))
            Assert.Equal("VER=1.1.2" & vbCrLf, Encoding.ASCII.GetString(data, 0, 11))
            ' A byte above 127 reaches the board as it is; the board answers "?CMD:" and it.
            Assert.Equal(2, port.Write(New Byte() {&HB0, 13}))
            ' The reply is "?CMD:" (5 bytes), then the byte &HB0 at index 5, then CR LF, 8 bytes
            ' in all.
            Assert.Equal(8, port.Read(8, data))
            Assert.Equal(&HB0, data(5))

            port.WorkingMode = FTDI_direct.Mode.Overlapped
            port.Write("DOA3C" & vbCr)
            ' In overlapped mode, a length of 0 reads what has arrived, here the 7 bytes of
            ' "DO=3C" and CR LF.
            Assert.Equal(7, port.Read(0, data))
            Assert.Equal("DO=3C" & vbCrLf, Encoding.ASCII.GetString(data, 0, 7))
            port.Write("VER" & vbCr)
            port.ClearInputBuffer()
            ' ClearInputBuffer drops the VER reply, so nothing is left to read.
            Assert.Equal(0, port.Read(0, data))

            port.Dtr = True
            port.Rts = False
            ' The simulated lines loop DTR to DSR and RTS to CTS, so with RTS off only DSR is on,
            ' and turning RTS on raises CTS.
            Assert.Equal(FTDI_direct.ModemStatusBits.DataSetReadyOn, port.ModemStatus)
            Assert.False(port.CheckLineStatus(FTDI_direct.ModemStatusBits.ClearToSendOn))
            port.Rts = True
            Assert.True(port.CheckLineStatus(FTDI_direct.ModemStatusBits.ClearToSendOn))
        Finally
            port.Close()
        End Try
        Assert.False(port.IsOpen)
        ' After Close, reading the modem status throws instead of returning a stale value.
        Assert.Throws(Of ApplicationException)(Function() port.ModemStatus)
    End Sub

End Class
