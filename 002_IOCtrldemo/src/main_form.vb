Imports IO_Ctrl

Partial Public Class main_form

    'USB IO controller
    Dim Controller As New Cl_IO_ctrl
    ''' <summary>
    ''' -1 means no input-change event is set. Otherwise it holds the monitored input, which is
    ''' switched off before a new one is set.
    ''' </summary>
    Dim event_enabled_dig_input As Integer = -1
    Dim devices_found As Integer
    Dim th_thread_update_gui As Threading.Thread

    Private Const VIRT_LED_WIDTH As Integer = 25
    Private Const VIRT_LED_HEIGHT As Integer = 25

    ''' <summary>
    ''' VB array bounds are inclusive, so these hold indices 0 to 8. Load fills only 0 to 7, so
    ''' index 8 stays Nothing.
    ''' </summary>
    Dim led_input(8) As cl_virtual_led
    Dim led_output(8) As cl_virtual_led

    Dim led_power As cl_virtual_led
    Dim led_connection As cl_virtual_led
    Dim led_comms As cl_virtual_led
    Dim led_sys_ok As cl_virtual_led
    Dim led_sys_error As cl_virtual_led
    Dim led_plc_mode As cl_virtual_led

    Dim ColorOk As Color = Color.Green

    <STAThread()> _
    Shared Sub Main()
        Application.Run(main_form)
    End Sub 'Main


    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call
    End Sub

    Private Sub main_form_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim status_led_pitch As Integer = 29
        Dim status_led_left As Integer = 11
        Dim y_top_most As Integer = 22

        Dim ColorOkOff As Color = Color.DarkGreen
        Dim ColorOkOn As Color = Color.LightGreen
        Dim ColorErrorOff As Color = Color.DarkRed
        Dim ColorErrorOn As Color = Color.Red
        Dim ColorPlcOff As Color = Color.DarkOrange
        Dim ColorPlcOn As Color = Color.Orange

        Ctrl_counter0.Text = "Counter 0 (@ digital input 6)"
        Ctrl_counter1.Text = "Counter 1 (@ digital input 7)"

        ' The designer sets -1. Counter 0 pairs with pulse 0 and counter 1 with pulse 1.
        Ctrl_counter0.pulse_nr = 0
        Ctrl_counter1.pulse_nr = 1

        'create, place and name the virtual leds
        For x As Integer = 0 To 7
            ' The pitch is 25 + 12 = 37 px, so input 0 is at x 268 and input 7 at x 527. Inputs
            ' sit in the row at 147, below the outputs at 109.
            led_input(x) = PlaceVirtualLed(268 + x * (VIRT_LED_WIDTH + 12), 147, ColorOkOff, ColorOkOn)
            ' Location is relative to Pic_USB_IO, not to the form.
            Pic_USB_IO.Controls.Add(led_input(x))
            led_input(x).SetOnState(False)
        Next x

        For x As Integer = 0 To 7
            led_output(x) = PlaceVirtualLed(268 + x * (VIRT_LED_WIDTH + 12), 109, ColorOkOff, ColorOkOn)
            Pic_USB_IO.Controls.Add(led_output(x))
            led_output(x).SetOnState(False)
        Next x

        'namen: power, connection, comms, sys_ok, sys_error, plc_mode
        Dim y As Integer = 0

        ' Rows are at 22 + 29 * y, so power is at 22, connection at 51 and comms at 80.
        led_power = PlaceVirtualLed(status_led_left, y_top_most + status_led_pitch * y, ColorOkOff, ColorOkOn)
        y += 1
        led_connection = PlaceVirtualLed(status_led_left, y_top_most + status_led_pitch * y, ColorOkOff, ColorOkOn)
        y += 1
        led_comms = PlaceVirtualLed(status_led_left, y_top_most + status_led_pitch * y, ColorOkOff, ColorOkOn)
        ' Adds a 10 px gap, so sys_ok is at 119, sys_error at 148 and plc_mode at 177.
        y_top_most += 10

        y += 1
        led_sys_ok = PlaceVirtualLed(status_led_left, y_top_most + status_led_pitch * y, ColorOkOff, ColorOkOn)
        y += 1
        led_sys_error = PlaceVirtualLed(status_led_left, y_top_most + status_led_pitch * y, ColorErrorOff, ColorErrorOn)
        y += 1
        led_plc_mode = PlaceVirtualLed(status_led_left, y_top_most + status_led_pitch * y, ColorPlcOff, ColorPlcOn)

        Pic_USB_IO.Controls.Add(led_power)
        Pic_USB_IO.Controls.Add(led_connection)
        Pic_USB_IO.Controls.Add(led_comms)
        Pic_USB_IO.Controls.Add(led_sys_ok)
        Pic_USB_IO.Controls.Add(led_sys_error)
        Pic_USB_IO.Controls.Add(led_plc_mode)

        led_power.SetOnState(False)
        led_connection.SetOnState(False)
        led_comms.SetOnState(False)
        led_sys_ok.SetOnState(False)
        led_sys_error.SetOnState(False)
        led_plc_mode.SetOnState(False)

        cb_event_select_input.Items.Clear()
        cb_event_select_input.Items.Add("0")
        cb_event_select_input.Items.Add("1")
        cb_event_select_input.Items.Add("2")
        cb_event_select_input.Items.Add("3")
        cb_event_select_input.Items.Add("4")
        cb_event_select_input.Items.Add("5")
        cb_event_select_input.Items.Add("6")
        cb_event_select_input.Items.Add("7")
        ' These texts must match the Case strings in btn_set_event_dig_inputs_Click exactly.
        cb_select_edge.Items.Clear()
        cb_select_edge.Items.Add("to on")
        cb_select_edge.Items.Add("to off")
        cb_select_edge.Items.Add("any change")

        Controller.diags_level = Cl_IO_ctrl.enum_diags_level.high

        ' Detection must run first so that the combo holds a name to connect to.
        DetectConnectedDevices()
        ConnectToSelectedDevice()
    End Sub

    Private Sub main_form_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles MyBase.Closing
        ' Stops the refresh thread and the device before the form closes.
        Disconnect()
        e.Cancel = False
    End Sub

    ''' <summary>
    ''' Creates the LED but does not add it to any container; the caller must add it to Pic_USB_IO.
    ''' </summary>
    Function PlaceVirtualLed(ByVal fromleft As Integer, ByVal fromtop As Integer, ByVal off_color As Color, ByVal on_color As Color) As cl_virtual_led
        Dim led As New cl_virtual_led
        led.Location = New System.Drawing.Point(fromleft, fromtop)
        led.Size = New System.Drawing.Size(VIRT_LED_WIDTH, VIRT_LED_HEIGHT)
        led.off_color = off_color
        led.on_color = on_color
        ' Every LED gets this click handler, including inputs and status LEDs.
        ' HandleClickBtnOutput acts only on output LEDs whose clicked flag is set.
        AddHandler led.Click, AddressOf Me.HandleClickBtnOutput
        Return led
    End Function

    ''' <summary>
    ''' i_is_enabled 0 disables and any other value enables. Counters other than 0 and 1 are
    ''' ignored. Each call clears the notify time and its colour; the notify value is cleared only
    ''' when disabling.
    ''' </summary>
    Sub CounterEventEnableGui(ByVal i_counter As Integer, ByVal i_is_enabled As Integer)
        Dim event_enabled As Boolean
        If i_is_enabled = 0 Then event_enabled = False Else event_enabled = True

        If i_counter = 0 Then
            lbl_txt_cnt0_set_for.Enabled = event_enabled
            tb_ct0_notify_value.Enabled = event_enabled
            lb_txt_cnt0_reached.Enabled = event_enabled
            tb_cnt0_notify_time.Enabled = event_enabled
            tb_cnt0_notify_time.Text = ""
            tb_cnt0_notify_time.BackColor = System.Drawing.SystemColors.Window

            If i_is_enabled = 0 Then
                tb_ct0_notify_value.Text = ""
            End If
        End If

        If i_counter = 1 Then
            lbl_txt_cnt1_set_for.Enabled = event_enabled
            tb_ct1_notify_value.Enabled = event_enabled
            lb_txt_cnt1_reached.Enabled = event_enabled
            tb_cnt1_notify_time.Enabled = event_enabled
            tb_cnt1_notify_time.Text = ""
            tb_cnt1_notify_time.BackColor = System.Drawing.SystemColors.Window

            If i_is_enabled = 0 Then
                tb_ct1_notify_value.Text = ""
            End If
        End If

    End Sub

    Private Sub btn_rescan_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btn_rescan.Click
        ' Does not reconnect; the user has to press Connect or pick a device.
        Disconnect()
        DetectConnectedDevices()
    End Sub

    Private Sub btn_reconnect_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btn_reconnect.Click
        If Controller.connected Then
            Disconnect()
        Else
            ConnectToSelectedDevice()
        End If
    End Sub
    ''' <summary>
    ''' Runs when the user picks a controller in the list and connects to it. Setting SelectedIndex
    ''' from code, as at start and on rescan, does not run it.
    ''' </summary>
    Private Sub cmb_controller_selection_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmb_controller_selection.SelectionChangeCommitted
        ConnectToSelectedDevice()
    End Sub
    ''' <summary>
    ''' Runs in a 10 ms loop. sleepcnt counts 50 down to 0, so every 51st pass is a full update with
    ''' performance data, roughly every 510 ms plus the time the updates take. The loop never exits
    ''' by itself; it ends through Abort in Disconnect or when the process ends, since it is a
    ''' background thread.
    ''' </summary>
    Sub ThreadUpdateGUI()
        Dim sleepcnt As Integer = 50 'slow update GUI down
        Threading.Thread.Sleep(2000) 'wait for main screen to come alive
        While (1 = 1)
            Threading.Thread.Sleep(10)

            If sleepcnt = 0 Then
                sleepcnt = 50
                UpdateGUI(True)
            Else
                sleepcnt -= 1
                UpdateGUI(False)
            End If
        End While
    End Sub

    Sub DetectConnectedDevices()
        Dim deviceNames() As String = Nothing 'List of connected controllers/devices
        devices_found = Controller.ListCompatibleDevices(deviceNames)
        cmb_controller_selection.Items.Clear()
        For i As Integer = 0 To devices_found - 1
            cmb_controller_selection.Items.Add(deviceNames(i))
        Next i
        ' The connect step uses the combo text, so the first device is preselected here.
        If devices_found > 0 Then
            cmb_controller_selection.SelectedIndex = 0
        Else
            cmb_controller_selection.Text = "none found"
        End If
    End Sub

    Sub ConnectToSelectedDevice()

        ' A Thread object can be started only once, so every connect builds a new one after
        ' Disconnect has aborted the old one.
        If Controller.connected Then
            Disconnect()
        End If
        th_thread_update_gui = New System.Threading.Thread(AddressOf Me.ThreadUpdateGUI)
        th_thread_update_gui.IsBackground = True 'stops the thread if this form is closed
        th_thread_update_gui.Name = "USB IO demo refresh GUI"
        th_thread_update_gui.Priority = System.Threading.ThreadPriority.Highest

        ' With no devices, the thread is built but never started.
        If devices_found = 0 Then Exit Sub 'no controllers created

        ' Connects by the name shown in the combo. The refresh thread starts only on success, and
        ' its 2 s initial wait normally lets InitializeDevice finish before the first poll.
        Controller.Connect(cmb_controller_selection.Text)
        If Controller.connected Then
            th_thread_update_gui.Start()
            btn_reconnect.Text = "Disconnect"
            InitializeDevice()
        End If
    End Sub

    Sub Disconnect()
        ' The refresh loop is stopped before the controller is closed, so polling does not
        ' continue on a closed connection.
        If Not (th_thread_update_gui Is Nothing) Then th_thread_update_gui.Abort()

        Controller.Disconnect()
        btn_reconnect.Text = "Connect"
        led_power.SetOnState(False)
        led_connection.SetOnState(False)
        led_comms.SetOnState(False)
        led_sys_ok.SetOnState(False)
    End Sub

    Sub InitializeDevice()
        'setup diagnostic text
        Controller.RegisterHandlerAddDiagsText(AddressOf Me.HandleAddDiagText)

        'disable timer events for each time
        If Controller.Properties.nr_counters > 0 Then CounterEventEnableGui(0, 0)
        ' Guarded by the device's counter count, so the GUI of a counter the device lacks is left
        ' untouched.
        If Controller.Properties.nr_counters > 1 Then CounterEventEnableGui(1, 0)

        'disable dig. input catched events
        Me.tb_dig_in_event_cnt0.Enabled = False
        Me.tb_dig_in_event_cnt1.Enabled = False

        'configure timer events for timer objects
        Controller.SetNotifyDigInputBank(0, 0, True) 'enable from all inputs in bank 0
        ' Both counters share one handler, which switches on the timer number.
        Controller.SetHandlerCounterNotifyValue(0, AddressOf Me.HandleTimerValueEvent)
        Controller.SetHandlerCounterNotifyValue(1, AddressOf Me.HandleTimerValueEvent)

        'show firmware version
        tb_firmware_version.Text = Controller.GetFirmwareVersionText(False)

    End Sub

    Sub UpdateGUI(ByVal i_also_update_performance As Boolean)
        'updates the CONTROLS on the GUI (no code should be here)
        Dim i As Integer
        Dim comm_ok As Boolean = True

        ' Batches the layout work of the many LED changes; it must stay paired with ResumeLayout
        ' below. Both run on the form's own thread, in turn with the LED changes, which the LEDs
        ' hand on to that thread too.
        Me.BeginInvoke(New MethodInvoker(AddressOf Me.SuspendLayout))
        ' All reads in this pass follow this single data fetch.
        Controller.RetreiveAllData(False)

        'digital inputs
        For i = 0 To 7
            ' Any non-zero value shows as on.
            If Controller.GetDigInput(0, i, False) = 0 Then
                led_input(i).SetOnState(False)
            Else
                led_input(i).SetOnState(True)
            End If
        Next

        'digital outputs
        For i = 0 To 7
            If Controller.GetDigOutput(0, i, False) = 0 Then
                led_output(i).SetOnState(False)
            Else
                led_output(i).SetOnState(True)
            End If
        Next

        '***CUSTOM-CODE*** :
        'Add your own handling code here, that must execute each run

        If i_also_update_performance Then 'these go not very often
            ' These values change slowly, so they are read only on the slow tick.
            tb_sample_speed.Text = Controller.GetSampleSpeed(True).ToString

            'show performance
            tb_response_best.Text = Controller.stats.min.ToString
            tb_response_avg.Text = Controller.stats.average.ToString
            tb_response_worst.Text = Controller.stats.max.ToString

            'show last reboot reset
            tb_last_reboot.Text = Controller.ResetSourceGet(True).ToString

        End If

        'counters
        Ctrl_counter0.value = Controller.GetCounterValue(0, False)
        Ctrl_counter1.value = Controller.GetCounterValue(1, False)

        ' The status LEDs follow Controller.connected on every pass.
        If Controller.connected Then
            led_power.SetOnState(True)
            led_connection.SetOnState(True)
            led_comms.SetOnState(True)
            led_sys_ok.SetOnState(True)
        Else
            led_power.SetOnState(False)
            led_connection.SetOnState(False)
            led_comms.SetOnState(False)
            led_sys_ok.SetOnState(False)
        End If
        Me.BeginInvoke(New MethodInvoker(AddressOf Me.ResumeLayout))

    End Sub


    Private Sub btn_response_reset_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btn_response_reset.Click
        Controller.stats.reset()
        tb_diags.Text = ""
    End Sub

    Private Sub btn_set_event_dig_inputs_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btn_set_event_dig_inputs.Click
        ' The combo holds "0" to "7"; with no input chosen, or text that is not a number, nothing
        ' is set.
        Dim input_to_monitor As Integer
        If Not Integer.TryParse(Me.cb_event_select_input.Text, input_to_monitor) Then Exit Sub
        Dim select_edge As eInputChange
        Select Case cb_select_edge.Text
            Case "to on"
                select_edge = eInputChange.to_on
            Case "to off"
                select_edge = eInputChange.to_off
            Case "any change"
                select_edge = eInputChange.any_change
        End Select

        ' A zero result returns early and leaves the previous event and event_enabled_dig_input
        ' unchanged.
        If Controller.SetNotifyDigInput(0, input_to_monitor, 1, True) = 0 Then
            Exit Sub
        End If

        'if previous event was present on another input, disable it 
        If Me.event_enabled_dig_input <> -1 And Me.event_enabled_dig_input <> input_to_monitor Then
            Controller.SetNotifyDigInput(0, event_enabled_dig_input, 0, True)
            Controller.SetHandlerDigInputNotifyChange(0, event_enabled_dig_input, eInputChange.any_change, Nothing)
        End If

        'remember this as the present dig input to monitor
        Me.event_enabled_dig_input = input_to_monitor

        'enable the new event
        Controller.SetHandlerDigInputNotifyChange(0, input_to_monitor, select_edge, AddressOf Me.HandleInputChangeEvent)

        ' Resets the colour so that ColorOk, set by the next event, marks it as new.
        tb_event_dig_in_time.BackColor = System.Drawing.SystemColors.Window

    End Sub
    ''' <summary>
    ''' The sender's identity gives the counter number; any other sender leaves it at 0.
    ''' </summary>
    Private Sub Ctrl_counter_TimeStampDigInputEventChanged(ByVal i_sender As Object, ByVal i_enabled As Integer) Handles Ctrl_counter1.TimeStampDigInputEventChanged, Ctrl_counter0.TimeStampDigInputEventChanged
        Dim counter_nr As Integer

        If i_sender Is Ctrl_counter0 Then counter_nr = 0
        If i_sender Is Ctrl_counter1 Then counter_nr = 1

        Controller.SetCounterNotifyDigInputs(counter_nr, i_enabled, True)

        CounterEventEnableGui(counter_nr, i_enabled)
    End Sub
    Private Sub Ctrl_counter_FirePulseOnCompareChanged(ByVal i_sender As Object, ByVal i_enabled As Integer, ByVal i_pulse_nr As Integer) Handles Ctrl_counter1.FirePulseOnCompareChanged, Ctrl_counter0.FirePulseOnCompareChanged
        Dim counter_nr As Integer

        If i_sender Is Ctrl_counter0 Then counter_nr = 0
        If i_sender Is Ctrl_counter1 Then counter_nr = 1

        Controller.SetFirePulseOnCounterCompare(counter_nr, i_enabled, i_pulse_nr)
    End Sub

    Private Sub Ctrl_counter_AssertCounterCompareSettings(ByVal i_sender As Object, ByVal i_notify As IO_ctrl.eNotifyValue, ByVal i_compare_value As Integer) Handles Ctrl_counter1.AssertCounterCompareSettings, Ctrl_counter0.AssertCounterCompareSettings
        Dim counter_nr As Integer
        Dim event_enabled As Integer

        ' Any notify mode other than off counts as enabled for the GUI.
        If i_notify = eNotifyValue.off Then
            event_enabled = 0
        Else
            event_enabled = 1
        End If

        If i_sender Is Ctrl_counter0 Then counter_nr = 0
        If i_sender Is Ctrl_counter1 Then counter_nr = 1

        Controller.SetCounterNotifyValue(counter_nr, i_notify, i_compare_value, True)
        CounterEventEnableGui(counter_nr, event_enabled)
        ' Shows the compare value the board confirmed; a relative value is shown as the absolute one.
        If event_enabled = 1 And counter_nr = 0 Then tb_ct0_notify_value.Text = Controller.GetCounterNotifyValue(0).ToString
        If event_enabled = 1 And counter_nr = 1 Then tb_ct1_notify_value.Text = Controller.GetCounterNotifyValue(1).ToString
    End Sub

    Private Sub Ctrl_counter_ResetTimer(ByVal i_sender As Object) Handles Ctrl_counter1.ResetTimer, Ctrl_counter0.ResetTimer
        Dim counter_nr As Integer
        If i_sender Is Ctrl_counter0 Then counter_nr = 0
        If i_sender Is Ctrl_counter1 Then counter_nr = 1

        ' The displayed value follows on the next UpdateGUI pass.
        Controller.SetCounterValue(counter_nr, 0, True)
    End Sub


    ''' <summary>
    ''' One handler serves all three pulse controls; the designer numbers them 0, 1 and 2.
    ''' </summary>
    Private Sub Ctrl_pulse0_SettingsApplied(ByVal i_pulse_nr As Integer, ByVal i_output_bank As Integer, ByVal i_output_nr As Integer, ByVal i_is_falling_edge As Integer, ByVal i_delay_ms As Integer, ByVal i_length_ms As Integer) Handles Ctrl_pulse2.SettingsApplied, Ctrl_pulse0.SettingsApplied, Ctrl_pulse1.SettingsApplied
        Controller.ConfigurePulse(i_pulse_nr, i_output_bank, i_output_nr, i_is_falling_edge, i_delay_ms, i_length_ms)
    End Sub

    Private Sub Ctrl_pulse0_FirePulse(ByVal i_pulse_nr As Integer) Handles Ctrl_pulse2.FirePulse, Ctrl_pulse0.FirePulse, Ctrl_pulse1.FirePulse
        Controller.FirePulse(i_pulse_nr)
    End Sub

    Public Sub HandleTimerValueEvent(ByVal i_timer_number As Integer, ByVal i_timer_value As Integer)
        'this routine executes a separate thread. Keep in mind that playing with the GUI must be synchronised 
        'with the main thread. Only the ctrl_cnt has been equipped to run thread-safe in a multithreaded environment (cThreadsafeTextbox)
        'AKA: avoid any mid-sized code here!

        'PS: i_timer_value is also available here

        ' Handed on to the form's thread, which shows it.
        If Me.InvokeRequired Then
            Me.BeginInvoke(New TimerValueEvent(AddressOf HandleTimerValueEvent), i_timer_number, i_timer_value)
            Exit Sub
        End If

        Select Case i_timer_number
            Case 0
                tb_cnt0_notify_time.Text = DateTime.Now.TimeOfDay.ToString
                tb_cnt0_notify_time.BackColor = ColorOk
            Case 1
                tb_cnt1_notify_time.Text = DateTime.Now.TimeOfDay.ToString
                tb_cnt1_notify_time.BackColor = ColorOk
        End Select

    End Sub
    ''' <summary>
    ''' Shows timestamp elements 0 and 1 in the cnt0 and cnt1 boxes, so the array must hold at least
    ''' two entries. The time shown is the host clock when the event is handled.
    ''' </summary>
    Public Sub HandleInputChangeEvent(ByVal i_bank_nr As Integer, ByVal i_input_nr As Integer, ByVal i_input_state As Integer, ByVal i_timestamp() As Integer)

        'in this sub you should quickly handle interrupt and post it to another routine
        'this sub is called from an independant thread. Do not update the GUI, but set a flag that the GUI interprets by itself and leave swiftly

        'keep in mind that the eventing system works via polling and may lose events if not
        'polled fast enough. So, if you handle in this sub, you'll never be able to identify lost events.
        'There are two "solutions": you can poll faster (less wait between polls)
        'or you can post your event to a software-based event que and periodically empty the que.

        'PS: i_input_state and i_timestamp() also available

        ' Handed on to the form's thread, which shows it.
        If Me.InvokeRequired Then
            Me.BeginInvoke(New InputChangeEvent(AddressOf HandleInputChangeEvent), i_bank_nr, i_input_nr, i_input_state, i_timestamp)
            Exit Sub
        End If
        tb_dig_in_event_cnt0.Text = i_timestamp(0).ToString
        tb_dig_in_event_cnt1.Text = i_timestamp(1).ToString
        tb_event_dig_in_time.Text = DateTime.Now.TimeOfDay.ToString
        tb_event_dig_in_time.BackColor = ColorOk

    End Sub

    Public Sub HandleAddDiagText(ByRef i_text As String)
        'this routine executes a separate thread. Keep in mind that playing with the GUI must be synchronised 
        'with the main thread. Only the ctrl_cnt has been equipped to run thread-safe in a multithreaded environment (cThreadsafeTextbox)
        If tb_diags Is Nothing Then Exit Sub
        ' Handed on to the form's thread, which reads and trims the box.
        If Me.InvokeRequired Then
            Me.BeginInvoke(New DlHandleAddDiagsText(AddressOf HandleAddDiagText), i_text)
            Exit Sub
        End If
        tb_diags.AppendText(i_text)
        Dim length As Integer = tb_diags.Text.Length
        ' Trims only after appending. Once the text passes 2000 characters, only the last 1800 are
        ' kept. For example, 2150 characters become Substring(350), which keeps 1800.
        If length > 2000 Then tb_diags.Text = tb_diags.Text.Substring(length - 1800)
    End Sub

    Public Sub ClearDiagText()
        'this routine executes a separate thread. Keep in mind that playing with the GUI must be synchronised 
        'with the main thread. Only the ctrl_cnt has been equipped to run thread-safe in a multithreaded environment (cThreadsafeTextbox)
        tb_diags.Text = ""
    End Sub
    Private Sub HandleClickBtnOutput(ByVal sender As System.Object, ByVal e As System.EventArgs)
        'enquire which output was clicked
        For i As Integer = 0 To 7
            ' Toggles: 0 becomes 1, anything else becomes 0.
            If led_output(i).clicked = True Then
                If Controller.GetDigOutput(0, i, False) = 0 Then
                    Controller.SetDigOutput(0, i, 1, True)
                Else
                    Controller.SetDigOutput(0, i, 0, True)
                End If
            End If
        Next i
    End Sub

    Private Sub btn_reset_reboot_reason_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btn_reset_reboo_reason.Click
        ' The reboot textbox shows the change on the next slow tick.
        Controller.ResetSourceClear()
    End Sub


End Class
