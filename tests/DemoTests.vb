' The demo's jobs: main_form driven through its controls as a user would, against the simulated
' boards. The demo connects to the first board, the 411.
Public Class DemoTests

    ''' <summary>
    ''' Reflection reaches protected members declared on Control and ComboBox, such as OnClick,
    ''' OnKeyPress and OnSelectionChangeCommitted, and the form's private Controller field; Invoke
    ''' on a virtual method still runs the control's own override.
    ''' </summary>
    Private Shared ReadOnly NonPublic As BindingFlags = BindingFlags.NonPublic Or BindingFlags.Instance

    ''' <summary>
    ''' Clears the 411 board, sets its outputs, starts the demo and waits until its refresh thread
    ''' has shown the board once.
    ''' </summary>
    Private Function StartDemo(Optional ByVal i_outputs As Byte = 0) As main_form
        ' The simulated driver opens a device through one handle at a time, so the board is
        ' released before the form connects to it. Because the outputs are wired to the inputs,
        ' i_outputs also sets the inputs the demo will show.
        Dim board As Cl_IO_ctrl = ConnectBoard(BOARD_411)
        board.SetDigOutputBank(0, i_outputs, True)
        board.Disconnect()
        Dim form As New main_form
        form.Show()
        ' Status LED 0 coming on is the sign that the refresh thread has drawn the board at least
        ' once; every test starts from this point.
        Assert.True(WaitUntil(Function() IsOn(StatusLed(form, 0))))
        Return form
    End Function

    ''' <summary>
    ''' Each test calls this from its Finally, so the form is closed even when an assertion fails.
    ''' </summary>
    Private Sub CloseDemo(ByVal i_form As main_form)
        i_form.Close()
        i_form.Dispose()
    End Sub

    ' Pic_USB_IO holds the input LEDs 0 to 7, the output LEDs 0 to 7, then the six status LEDs.
    Private Function InputLed(ByVal i_form As main_form, ByVal i_nr As Integer) As cl_virtual_led
        Return DirectCast(i_form.Pic_USB_IO.Controls(i_nr), cl_virtual_led)
    End Function

    Private Function OutputLed(ByVal i_form As main_form, ByVal i_nr As Integer) As cl_virtual_led
        ' With the layout above, OutputLed(form, 3) is Controls(11) and StatusLed(form, 1) is
        ' Controls(17).
        Return DirectCast(i_form.Pic_USB_IO.Controls(8 + i_nr), cl_virtual_led)
    End Function

    Private Function StatusLed(ByVal i_form As main_form, ByVal i_nr As Integer) As cl_virtual_led
        Return DirectCast(i_form.Pic_USB_IO.Controls(16 + i_nr), cl_virtual_led)
    End Function

    Private Function IsOn(ByVal i_led As cl_virtual_led) As Boolean
        ' An LED counts as on only while its ForeColor is exactly its on_color.
        Return i_led.ForeColor = i_led.on_color
    End Function

    ''' <summary>
    ''' A mouse click: a check box toggles, then Click is raised.
    ''' </summary>
    Private Sub UserClick(ByVal i_control As Control)
        ' OnClick is looked up on Control, but the invoke dispatches to the control's override,
        ' which is how a CheckBox changes its state before Click is raised.
        GetType(Control).GetMethod("OnClick", NonPublic).Invoke(i_control, New Object() {EventArgs.Empty})
    End Sub

    ''' <summary>
    ''' Clicks an output LED and waits until the demo shows the board's output and input.
    ''' </summary>
    Private Sub ToggleOutput(ByVal i_form As main_form, ByVal i_nr As Integer)
        ' The state is read before the click, so the wait below holds whichever way the output was
        ' set.
        Dim was_on As Boolean = IsOn(OutputLed(i_form, i_nr))
        UserClick(OutputLed(i_form, i_nr))
        ' Both LEDs must change: the output LED shows what was sent, and the input LED shows what
        ' the board reports back through the output-to-input wiring.
        Assert.True(WaitUntil(Function() IsOn(OutputLed(i_form, i_nr)) <> was_on AndAlso IsOn(InputLed(i_form, i_nr)) <> was_on))
    End Sub

    ''' <summary>
    ''' Records the thread of each change of i_control's colour i_property ("ForeColor" or
    ''' "BackColor").
    ''' </summary>
    Private Function ThreadsThatChange(ByVal i_control As Control, ByVal i_property As String) As List(Of Integer)
        Dim threads As New List(Of Integer)
        ' The handler can run on any thread, so the list is locked while it is written. Callers
        ' compare the recorded ids with the test thread's id.
        GetType(Control).GetEvent(i_property & "Changed").AddEventHandler(i_control, New EventHandler(Sub()
                                                                                                          SyncLock threads
                                                                                                              threads.Add(Thread.CurrentThread.ManagedThreadId)
                                                                                                          End SyncLock
                                                                                                      End Sub))
        Return threads
    End Function

    Private Function Find(Of T As Control)(ByVal i_parent As Control, ByVal i_name As String) As T
        ' The search covers nested controls and takes the first match; it throws when the name is
        ' not found.
        Return DirectCast(i_parent.Controls.Find(i_name, True)(0), T)
    End Function

    ''' <summary>
    ''' Ticks "enabled" of counter 0's compare, enters the value and clicks update.
    ''' </summary>
    Private Sub EnableCounter0Compare(ByVal i_form As main_form, ByVal i_value As String)
        UserClick(i_form.Ctrl_counter0.cb_notify_value_enabled)
        Find(Of TextBox)(i_form.Ctrl_counter0, "tb_notify_value").Text = i_value
        Find(Of Button)(i_form.Ctrl_counter0, "btn_update_notify_value").PerformClick()
    End Sub

    <Fact>
    Public Sub StartConnectsToTheFirstBoardAndShowsIt()
        ' &H5 sets bits 0 and 2, so outputs 0 and 2 and, through the wiring, inputs 0 and 2 are
        ' on. That gives True, False, True, False below.
        Dim form As main_form = StartDemo(&H5)
        Try
            ' The bench has five devices, but the AVR programmer has another device id and does
            ' not appear in the list.
            Assert.Equal({BOARD_411, BOARD_301, BOARD_211, BOARD_LEGACY}, form.cmb_controller_selection.Items.Cast(Of String)().ToArray())
            Assert.Equal(BOARD_411, form.cmb_controller_selection.Text)
            ' This is the simulated board's firmware version, as answered to VER.
            Assert.Equal("1.1.2", form.tb_firmware_version.Text)
            Assert.Equal("Disconnect", form.btn_reconnect.Text)
            Assert.True(WaitUntil(Function() IsOn(OutputLed(form, 0)) And IsOn(InputLed(form, 2))))
            Assert.Equal({True, False, True, False}, {0, 1, 2, 3}.Select(Function(i) IsOn(OutputLed(form, i))).ToArray())
            Assert.Equal({True, False, True, False}, {0, 1, 2, 3}.Select(Function(i) IsOn(InputLed(form, i))).ToArray())
            Assert.True(IsOn(StatusLed(form, 1)) And IsOn(StatusLed(form, 3)))
        Finally
            CloseDemo(form)
        End Try
    End Sub

    <Fact>
    Public Sub RescanDisconnectsAndListsTheBoardsAgain()
        Dim form As main_form = StartDemo()
        Try
            ' A rescan drops the connection, so status LED 0 goes off, but the list is refilled
            ' and the 411 stays selected.
            form.btn_rescan.PerformClick()
            Assert.Equal("Connect", form.btn_reconnect.Text)
            Assert.False(IsOn(StatusLed(form, 0)))
            Assert.Equal(4, form.cmb_controller_selection.Items.Count)
            Assert.Equal(BOARD_411, form.cmb_controller_selection.Text)
            ' the demo let the board go
            ConnectBoard(BOARD_411).Disconnect()
        Finally
            CloseDemo(form)
        End Try
    End Sub

    <Fact>
    Public Sub TheButtonDisconnectsAndConnects()
        Dim form As main_form = StartDemo()
        Try
            form.btn_reconnect.PerformClick()
            Assert.Equal("Connect", form.btn_reconnect.Text)
            Assert.False(IsOn(StatusLed(form, 1)))
            form.btn_reconnect.PerformClick()
            Assert.Equal("Disconnect", form.btn_reconnect.Text)
            Assert.True(WaitUntil(Function() IsOn(StatusLed(form, 1))))
            ToggleOutput(form, 2)
        Finally
            CloseDemo(form)
        End Try
    End Sub

    <Fact>
    Public Sub PickingABoardConnectsToIt()
        Dim form As main_form = StartDemo()
        Try
            ' Index 2 in the list of 411, 301, 211 and legacy is the 211 board.
            form.cmb_controller_selection.SelectedIndex = 2
            ' Setting SelectedIndex from code does not raise SelectionChangeCommitted, so the
            ' event is raised through reflection, as a user's choice would raise it.
            GetType(ComboBox).GetMethod("OnSelectionChangeCommitted", NonPublic).Invoke(form.cmb_controller_selection, New Object() {EventArgs.Empty})
            Assert.Equal("Disconnect", form.btn_reconnect.Text)
            ' The demo holds the 211 board now and let the 411 board go.
            Assert.Throws(Of ApplicationException)(Function() New Cl_IO_ctrl().Connect(BOARD_211))
            ConnectBoard(BOARD_411).Disconnect()
        Finally
            CloseDemo(form)
        End Try
    End Sub

    <Fact>
    Public Sub ClickingAnOutputLedTogglesTheOutput()
        Dim form As main_form = StartDemo()
        ' The handler is attached before any toggle, so every colour change of input LED 3 is
        ' recorded.
        Dim led_threads As List(Of Integer) = ThreadsThatChange(InputLed(form, 3), "ForeColor")
        Try
            ToggleOutput(form, 3)
            Assert.True(IsOn(InputLed(form, 3)))
            ToggleOutput(form, 3)
            Assert.False(IsOn(InputLed(form, 3)))
            ' The refresh thread has the form's own thread change the LEDs.
            Assert.Equal({Thread.CurrentThread.ManagedThreadId}, led_threads.Distinct())
        Finally
            CloseDemo(form)
        End Try
    End Sub

    <Fact>
    Public Sub TheCounterShowsTheBoardsValueAndResets()
        Dim form As main_form = StartDemo()
        Dim value_box As TextBox = Find(Of TextBox)(form.Ctrl_counter0, "tb_value")
        Try
            ' Starting from off, three toggles give on, off, on: two rising edges on input 6,
            ' which counter 0 counts, so the value is 2.
            ToggleOutput(form, 6)
            ToggleOutput(form, 6)
            ToggleOutput(form, 6)
            Assert.True(WaitUntil(Function() value_box.Text = "2"))
            Find(Of Button)(form.Ctrl_counter0, "btn_reset").PerformClick()
            ' After the reset, output 6 is on, so the first toggle falls and only the second
            ' rises, giving 1.
            ToggleOutput(form, 6)
            ToggleOutput(form, 6)
            Assert.True(WaitUntil(Function() value_box.Text = "1"))
        Finally
            CloseDemo(form)
        End Try
    End Sub

    <Fact>
    Public Sub CounterCompareShowsWhenTheValueIsReached()
        Dim form As main_form = StartDemo()
        Dim value_box As TextBox = Find(Of TextBox)(form.Ctrl_counter0, "tb_notify_value")
        Dim event_threads As List(Of Integer) = ThreadsThatChange(form.tb_cnt0_notify_time, "BackColor")
        Try
            EnableCounter0Compare(form, "2")
            Assert.True(form.tb_cnt0_notify_time.Enabled)
            Assert.Equal("2", form.tb_ct0_notify_value.Text)
            ' The first rising edge makes the counter 1, below the compare value 2, so no time is
            ' shown yet.
            ToggleOutput(form, 6)
            Assert.Equal("", form.tb_cnt0_notify_time.Text)
            ' Off, then on again: the second rising edge makes the counter 2, the board sends its
            ' compare event, and the time is filled in.
            ToggleOutput(form, 6)
            ToggleOutput(form, 6)
            Assert.True(WaitUntil(Function() form.tb_cnt0_notify_time.Text <> ""))

            ' relative to the counter's value (2), entered with Enter
            UserClick(form.Ctrl_counter0.cb_value_is_delta)
            value_box.Text = "1"
            ' Enter sends the delta. The board adds it to the counter's value, so the compare
            ' value becomes 2 + 1 = 3.
            GetType(Control).GetMethod("OnKeyPress", NonPublic).Invoke(value_box, New Object() {New KeyPressEventArgs(ChrW(Keys.Enter))})
            Assert.Equal("", form.tb_cnt0_notify_time.Text)
            Assert.Equal("3", form.tb_ct0_notify_value.Text)
            ' Output 6 is on here, so this toggle falls and the next one rises, bringing the
            ' counter to 3.
            ToggleOutput(form, 6)
            ToggleOutput(form, 6)
            Assert.True(WaitUntil(Function() form.tb_cnt0_notify_time.Text <> ""))
            Assert.Equal({Thread.CurrentThread.ManagedThreadId}, event_threads.Distinct())

            ' a value beyond Integer is not sent
            value_box.Text = "99999999999"
            Find(Of Button)(form.Ctrl_counter0, "btn_update_notify_value").PerformClick()
            ' 99999999999 is larger than Integer.MaxValue (2147483647), so the compare value stays
            ' 3.
            Assert.Equal("3", form.tb_ct0_notify_value.Text)

            UserClick(form.Ctrl_counter0.cb_notify_value_enabled)
            ' Unticking "enabled" clears the compare value shown.
            Assert.Equal("", form.tb_ct0_notify_value.Text)
        Finally
            CloseDemo(form)
        End Try
    End Sub

    <Fact>
    Public Sub InputEventsShowTheCounterValues()
        Dim form As main_form = StartDemo()
        Try
            ' With this box ticked, counter 0's value is expected with each input event.
            UserClick(form.Ctrl_counter0.cb_notify_event_digio)
            ToggleOutput(form, 6)
            ToggleOutput(form, 6)
            ' Three toggles from off give two rising edges on input 6, the 2 that the input 3
            ' event carries below.
            ToggleOutput(form, 6)
            form.cb_event_select_input.SelectedIndex = 3
            form.cb_select_edge.SelectedIndex = 2
            form.btn_set_event_dig_inputs.PerformClick()
            ToggleOutput(form, 3)
            Assert.True(WaitUntil(Function() form.tb_dig_in_event_cnt0.Text = "2"))
            Assert.Equal("0", form.tb_dig_in_event_cnt1.Text)
        Finally
            CloseDemo(form)
        End Try
    End Sub

    <Fact>
    Public Sub TheCounterFiresItsPulseWhenItReachesItsValue()
        Dim form As main_form = StartDemo()
        Try
            ' Pulse 0 is set to drive output 5 for 500 ms.
            form.Ctrl_pulse0.tb_output.Text = "5"
            form.Ctrl_pulse0.tb_pulse_duration.Text = "500"
            form.Ctrl_pulse0.btn_set.PerformClick()
            EnableCounter0Compare(form, "1")
            Assert.Equal("fire pulse 0", form.Ctrl_counter0.cb_fire_pulse.Text)
            ' This links the pulse to counter 0, so reaching the compare value 1 fires pulse 0.
            UserClick(form.Ctrl_counter0.cb_fire_pulse)
            ' Output 6 starts off, so this click rises, counts 1 and reaches the compare value;
            ' the board then fires pulse 0, and input 5 goes on and then off.
            UserClick(OutputLed(form, 6))
            Assert.True(WaitUntil(Function() IsOn(InputLed(form, 5))))
            Assert.True(WaitUntil(Function() Not IsOn(InputLed(form, 5))))
        Finally
            CloseDemo(form)
        End Try
    End Sub

    <Fact>
    Public Sub PulsesAreSetAndFired()
        Dim form As main_form = StartDemo()
        Dim pulse As ctrl_pulse = form.Ctrl_pulse1
        Try
            pulse.tb_output.Text = "4"
            pulse.tb_pulse_delay.Text = "100"
            pulse.tb_pulse_duration.Text = "500"
            pulse.btn_set.PerformClick()
            ' Button1 fires pulse 1. After its 100 ms delay, output 4 is on for 500 ms and then
            ' off again.
            pulse.Button1.PerformClick()
            Assert.True(WaitUntil(Function() IsOn(InputLed(form, 4))))
            Assert.True(WaitUntil(Function() Not IsOn(InputLed(form, 4))))

            ' active low, on an output that is on
            ToggleOutput(form, 4)
            ' With output 4 on, an active-low pulse first drives it off and then back on, so the
            ' input LED shows off and then on.
            UserClick(pulse.cb_ist_active_low)
            pulse.btn_set.PerformClick()
            pulse.Button1.PerformClick()
            Assert.True(WaitUntil(Function() Not IsOn(InputLed(form, 4))))
            Assert.True(WaitUntil(Function() IsOn(InputLed(form, 4))))

            ' an empty delay is rejected, and the pulse keeps its settings
            pulse.tb_pulse_delay.Text = ""
            ' Since the rejected settings never reach the board, this fire repeats the active-low
            ' pulse: off, then on.
            pulse.btn_set.PerformClick()
            pulse.Button1.PerformClick()
            Assert.True(WaitUntil(Function() Not IsOn(InputLed(form, 4))))
            Assert.True(WaitUntil(Function() IsOn(InputLed(form, 4))))
        Finally
            CloseDemo(form)
        End Try
    End Sub

    <Fact>
    Public Sub CatchesTheChosenEdgeOfAnInput()
        Dim form As main_form = StartDemo()
        Dim event_threads As List(Of Integer) = ThreadsThatChange(form.tb_event_dig_in_time, "BackColor")
        Try
            ' no input chosen yet: nothing is set
            form.btn_set_event_dig_inputs.PerformClick()
            form.cb_event_select_input.SelectedIndex = 3
            form.cb_select_edge.SelectedIndex = 0
            form.btn_set_event_dig_inputs.PerformClick()
            ToggleOutput(form, 3)
            Assert.True(WaitUntil(Function() form.tb_event_dig_in_time.Text <> ""))
            Assert.Equal("0", form.tb_dig_in_event_cnt0.Text)
            form.tb_event_dig_in_time.Text = ""
            ToggleOutput(form, 3)
            ' The simulated board reports every change of a notified input, so the missing event
            ' on this falling toggle comes from the demo's edge choice. The sleep and DoEvents
            ' give any queued update time to show.
            Thread.Sleep(200)
            Application.DoEvents()
            Assert.Equal("", form.tb_event_dig_in_time.Text)
            ToggleOutput(form, 3)
            Assert.True(WaitUntil(Function() form.tb_event_dig_in_time.Text <> ""))

            ' the same input again, for the other edge
            form.cb_select_edge.SelectedIndex = 1
            form.btn_set_event_dig_inputs.PerformClick()
            form.tb_event_dig_in_time.Text = ""
            ToggleOutput(form, 3)
            Assert.True(WaitUntil(Function() form.tb_event_dig_in_time.Text <> ""))
            Assert.Equal({Thread.CurrentThread.ManagedThreadId}, event_threads.Distinct())
        Finally
            CloseDemo(form)
        End Try
    End Sub

    ' The only test that clears the 411 board's reset source, which is power-on until then.
    <Fact>
    Public Sub SystemStatusShowsResponseTimesSampleSpeedAndLastReboot()
        Dim form As main_form = StartDemo()
        Try
            ' The board answers RS with its rate as five digits, 10000.
            Assert.True(WaitUntil(Function() form.tb_sample_speed.Text = "10000"))
            ' Until the clear further down, the 411's reset source is 01, the power-on bit.
            Assert.True(WaitUntil(Function() form.tb_last_reboot.Text = "PwrOn"))
            Assert.InRange(CDbl(form.tb_response_avg.Text), CDbl(form.tb_response_best.Text), CDbl(form.tb_response_worst.Text))
            form.tb_diags.Text = "earlier diagnostics"
            ' Resetting the response times also clears the diagnostics box.
            form.btn_response_reset.PerformClick()
            Assert.Equal("", form.tb_diags.Text)
            form.btn_reset_reboo_reason.PerformClick()
            ' RESSRCCLR zeroes the board's reset source and is answered RESSRC=CLR, which the demo
            ' shows as "Clr".
            Assert.True(WaitUntil(Function() form.tb_last_reboot.Text = "Clr"))
        Finally
            CloseDemo(form)
        End Try
    End Sub

    <Fact>
    Public Sub TheDiagnosticsBoxShowsACommandThatCouldNotBeSent()
        Dim form As main_form = StartDemo()
        Try
            ' The board is unplugged: its driver handle closes under the demo.
            Dim controller As Cl_IO_ctrl = DirectCast(GetType(main_form).GetField("Controller", NonPublic).GetValue(form), Cl_IO_ctrl)
            ' Once closed, the handle is gone from the driver's table, so every later call on it
            ' returns FT_INVALID_HANDLE.
            D2XX_mod.FT_Close(controller.m_comm_handle)
            Assert.True(WaitUntil(Function() form.tb_diags.Text.Contains("post cmd: unable to send")))
        Finally
            CloseDemo(form)
        End Try
    End Sub

End Class
