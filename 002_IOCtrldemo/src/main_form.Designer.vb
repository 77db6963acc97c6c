Partial Public Class main_form
    Inherits System.Windows.Forms.Form

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents lblConnectionState As System.Windows.Forms.Label
    Friend WithEvents Pic_USB_IO As System.Windows.Forms.PictureBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents cmb_controller_selection As System.Windows.Forms.ComboBox
    Friend WithEvents btn_rescan As System.Windows.Forms.Button
    Friend WithEvents btn_reconnect As System.Windows.Forms.Button
    Friend WithEvents gb_connection As System.Windows.Forms.GroupBox
    Friend WithEvents tb_diags As IO_ctrl_demo.cThreadsafeTextbox
    Friend WithEvents gb_response_time As System.Windows.Forms.GroupBox
    Friend WithEvents best As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents tb_response_worst As IO_ctrl_demo.cThreadsafeTextbox
    Friend WithEvents tb_response_avg As IO_ctrl_demo.cThreadsafeTextbox
    Friend WithEvents tb_response_best As IO_ctrl_demo.cThreadsafeTextbox
    Friend WithEvents btn_response_reset As System.Windows.Forms.Button
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents tb_sample_speed As IO_ctrl_demo.cThreadsafeTextbox
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents gb_event_dig_inputs As System.Windows.Forms.GroupBox
    Friend WithEvents cb_event_select_input As System.Windows.Forms.ComboBox
    Friend WithEvents cb_select_edge As System.Windows.Forms.ComboBox
    Friend WithEvents btn_set_event_dig_inputs As System.Windows.Forms.Button
    Friend WithEvents tb_event_dig_in_time As IO_ctrl_demo.cThreadsafeTextbox
    Friend WithEvents Label9 As System.Windows.Forms.Label
    Friend WithEvents lbl_dig_in_event_counter0 As System.Windows.Forms.Label
    Friend WithEvents gb_counter_events As System.Windows.Forms.GroupBox
    Friend WithEvents tb_ct0_notify_value As IO_ctrl_demo.cThreadsafeTextbox
    Friend WithEvents tb_cnt0_notify_time As IO_ctrl_demo.cThreadsafeTextbox
    Friend WithEvents tb_ct1_notify_value As IO_ctrl_demo.cThreadsafeTextbox
    Friend WithEvents tb_cnt1_notify_time As IO_ctrl_demo.cThreadsafeTextbox
    Friend WithEvents lb_txt_cnt1_reached As System.Windows.Forms.Label
    Friend WithEvents lb_txt_cnt0_reached As System.Windows.Forms.Label
    Friend WithEvents lbl_txt_cnt1_set_for As System.Windows.Forms.Label
    Friend WithEvents lbl_txt_cnt0_set_for As System.Windows.Forms.Label
    Friend WithEvents tb_dig_in_event_cnt1 As IO_ctrl_demo.cThreadsafeTextbox
    Friend WithEvents tb_dig_in_event_cnt0 As IO_ctrl_demo.cThreadsafeTextbox
    Friend WithEvents gb_pulses As System.Windows.Forms.GroupBox
    Friend WithEvents Ctrl_pulse0 As IO_ctrl_demo.ctrl_pulse
    Friend WithEvents Ctrl_pulse1 As IO_ctrl_demo.ctrl_pulse
    Friend WithEvents Ctrl_pulse2 As IO_ctrl_demo.ctrl_pulse
    Friend WithEvents Ctrl_counter0 As IO_ctrl_demo.ctrl_counter
    Friend WithEvents Label8 As System.Windows.Forms.Label
    Friend WithEvents tb_firmware_version As IO_ctrl_demo.cThreadsafeTextbox
    Friend WithEvents tb_last_reboot As IO_ctrl_demo.cThreadsafeTextbox
    Friend WithEvents Label10 As System.Windows.Forms.Label
    Friend WithEvents btn_reset_reboo_reason As System.Windows.Forms.Button
    Friend WithEvents Ctrl_counter1 As IO_ctrl_demo.ctrl_counter
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(main_form))
        Me.Label5 = New System.Windows.Forms.Label
        Me.Pic_USB_IO = New System.Windows.Forms.PictureBox
        Me.gb_connection = New System.Windows.Forms.GroupBox
        Me.Label8 = New System.Windows.Forms.Label
        Me.tb_firmware_version = New IO_ctrl_demo.cThreadsafeTextbox
        Me.btn_reconnect = New System.Windows.Forms.Button
        Me.btn_rescan = New System.Windows.Forms.Button
        Me.cmb_controller_selection = New System.Windows.Forms.ComboBox
        Me.Label1 = New System.Windows.Forms.Label
        Me.gb_response_time = New System.Windows.Forms.GroupBox
        Me.btn_reset_reboo_reason = New System.Windows.Forms.Button
        Me.tb_last_reboot = New IO_ctrl_demo.cThreadsafeTextbox
        Me.Label10 = New System.Windows.Forms.Label
        Me.tb_sample_speed = New IO_ctrl_demo.cThreadsafeTextbox
        Me.Label6 = New System.Windows.Forms.Label
        Me.Label4 = New System.Windows.Forms.Label
        Me.btn_response_reset = New System.Windows.Forms.Button
        Me.Label3 = New System.Windows.Forms.Label
        Me.tb_response_worst = New IO_ctrl_demo.cThreadsafeTextbox
        Me.Label2 = New System.Windows.Forms.Label
        Me.tb_response_avg = New IO_ctrl_demo.cThreadsafeTextbox
        Me.best = New System.Windows.Forms.Label
        Me.tb_response_best = New IO_ctrl_demo.cThreadsafeTextbox
        Me.gb_event_dig_inputs = New System.Windows.Forms.GroupBox
        Me.tb_dig_in_event_cnt1 = New IO_ctrl_demo.cThreadsafeTextbox
        Me.lbl_dig_in_event_counter0 = New System.Windows.Forms.Label
        Me.tb_dig_in_event_cnt0 = New IO_ctrl_demo.cThreadsafeTextbox
        Me.Label9 = New System.Windows.Forms.Label
        Me.tb_event_dig_in_time = New IO_ctrl_demo.cThreadsafeTextbox
        Me.btn_set_event_dig_inputs = New System.Windows.Forms.Button
        Me.cb_select_edge = New System.Windows.Forms.ComboBox
        Me.cb_event_select_input = New System.Windows.Forms.ComboBox
        Me.Label7 = New System.Windows.Forms.Label
        Me.gb_counter_events = New System.Windows.Forms.GroupBox
        Me.lb_txt_cnt1_reached = New System.Windows.Forms.Label
        Me.lbl_txt_cnt1_set_for = New System.Windows.Forms.Label
        Me.tb_ct1_notify_value = New IO_ctrl_demo.cThreadsafeTextbox
        Me.tb_cnt1_notify_time = New IO_ctrl_demo.cThreadsafeTextbox
        Me.lb_txt_cnt0_reached = New System.Windows.Forms.Label
        Me.lbl_txt_cnt0_set_for = New System.Windows.Forms.Label
        Me.tb_ct0_notify_value = New IO_ctrl_demo.cThreadsafeTextbox
        Me.tb_cnt0_notify_time = New IO_ctrl_demo.cThreadsafeTextbox
        Me.gb_pulses = New System.Windows.Forms.GroupBox
        Me.Ctrl_pulse0 = New IO_ctrl_demo.ctrl_pulse
        Me.Ctrl_pulse1 = New IO_ctrl_demo.ctrl_pulse
        Me.Ctrl_pulse2 = New IO_ctrl_demo.ctrl_pulse
        Me.Ctrl_counter1 = New IO_ctrl_demo.ctrl_counter
        Me.Ctrl_counter0 = New IO_ctrl_demo.ctrl_counter
        Me.tb_diags = New IO_ctrl_demo.cThreadsafeTextbox
        CType(Me.Pic_USB_IO, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.gb_connection.SuspendLayout()
        Me.gb_response_time.SuspendLayout()
        Me.gb_event_dig_inputs.SuspendLayout()
        Me.gb_counter_events.SuspendLayout()
        Me.gb_pulses.SuspendLayout()
        Me.SuspendLayout()
        '
        'Label5
        '
        Me.Label5.Font = New System.Drawing.Font("Comic Sans MS", 15.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label5.Location = New System.Drawing.Point(16, 16)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(504, 48)
        Me.Label5.TabIndex = 128
        Me.Label5.Text = "Northwind Devices USB I/O controller"
        '
        'Pic_USB_IO
        '
        Me.Pic_USB_IO.Image = CType(resources.GetObject("Pic_USB_IO.Image"), System.Drawing.Image)
        Me.Pic_USB_IO.Location = New System.Drawing.Point(4, 6)
        Me.Pic_USB_IO.Name = "Pic_USB_IO"
        Me.Pic_USB_IO.Size = New System.Drawing.Size(568, 296)
        Me.Pic_USB_IO.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.Pic_USB_IO.TabIndex = 0
        Me.Pic_USB_IO.TabStop = False
        '
        'gb_connection
        '
        Me.gb_connection.Controls.Add(Me.Label8)
        Me.gb_connection.Controls.Add(Me.tb_firmware_version)
        Me.gb_connection.Controls.Add(Me.btn_reconnect)
        Me.gb_connection.Controls.Add(Me.btn_rescan)
        Me.gb_connection.Controls.Add(Me.cmb_controller_selection)
        Me.gb_connection.Controls.Add(Me.Label1)
        Me.gb_connection.Location = New System.Drawing.Point(580, 8)
        Me.gb_connection.Name = "gb_connection"
        Me.gb_connection.Size = New System.Drawing.Size(262, 77)
        Me.gb_connection.TabIndex = 1
        Me.gb_connection.TabStop = False
        Me.gb_connection.Text = "device / connection status"
        '
        'Label8
        '
        Me.Label8.Location = New System.Drawing.Point(1, 48)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(43, 18)
        Me.Label8.TabIndex = 12
        Me.Label8.Text = "fw ver."
        Me.Label8.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'tb_firmware_version
        '
        Me.tb_firmware_version.Location = New System.Drawing.Point(58, 48)
        Me.tb_firmware_version.Name = "tb_firmware_version"
        Me.tb_firmware_version.ReadOnly = True
        Me.tb_firmware_version.Size = New System.Drawing.Size(60, 20)
        Me.tb_firmware_version.TabIndex = 11
        Me.tb_firmware_version.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'btn_reconnect
        '
        Me.btn_reconnect.Location = New System.Drawing.Point(176, 44)
        Me.btn_reconnect.Name = "btn_reconnect"
        Me.btn_reconnect.Size = New System.Drawing.Size(72, 20)
        Me.btn_reconnect.TabIndex = 3
        Me.btn_reconnect.Text = "Disconnect"
        '
        'btn_rescan
        '
        Me.btn_rescan.Location = New System.Drawing.Point(176, 24)
        Me.btn_rescan.Name = "btn_rescan"
        Me.btn_rescan.Size = New System.Drawing.Size(72, 20)
        Me.btn_rescan.TabIndex = 2
        Me.btn_rescan.Text = "rescan"
        '
        'cmb_controller_selection
        '
        Me.cmb_controller_selection.Location = New System.Drawing.Point(58, 23)
        Me.cmb_controller_selection.Name = "cmb_controller_selection"
        Me.cmb_controller_selection.Size = New System.Drawing.Size(112, 21)
        Me.cmb_controller_selection.TabIndex = 1
        Me.cmb_controller_selection.Text = "none found"
        '
        'Label1
        '
        Me.Label1.Location = New System.Drawing.Point(1, 24)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(56, 16)
        Me.Label1.TabIndex = 0
        Me.Label1.Text = "controller:"
        Me.Label1.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'gb_response_time
        '
        Me.gb_response_time.Controls.Add(Me.btn_reset_reboo_reason)
        Me.gb_response_time.Controls.Add(Me.tb_last_reboot)
        Me.gb_response_time.Controls.Add(Me.Label10)
        Me.gb_response_time.Controls.Add(Me.tb_sample_speed)
        Me.gb_response_time.Controls.Add(Me.Label6)
        Me.gb_response_time.Controls.Add(Me.Label4)
        Me.gb_response_time.Controls.Add(Me.btn_response_reset)
        Me.gb_response_time.Controls.Add(Me.Label3)
        Me.gb_response_time.Controls.Add(Me.tb_response_worst)
        Me.gb_response_time.Controls.Add(Me.Label2)
        Me.gb_response_time.Controls.Add(Me.tb_response_avg)
        Me.gb_response_time.Controls.Add(Me.best)
        Me.gb_response_time.Controls.Add(Me.tb_response_best)
        Me.gb_response_time.Location = New System.Drawing.Point(580, 276)
        Me.gb_response_time.Name = "gb_response_time"
        Me.gb_response_time.Size = New System.Drawing.Size(262, 122)
        Me.gb_response_time.TabIndex = 11
        Me.gb_response_time.TabStop = False
        Me.gb_response_time.Text = "system status"
        '
        'btn_reset_reboo_reason
        '
        Me.btn_reset_reboo_reason.Location = New System.Drawing.Point(203, 93)
        Me.btn_reset_reboo_reason.Name = "btn_reset_reboo_reason"
        Me.btn_reset_reboo_reason.Size = New System.Drawing.Size(40, 20)
        Me.btn_reset_reboo_reason.TabIndex = 12
        Me.btn_reset_reboo_reason.Text = "reset"
        '
        'tb_last_reboot
        '
        Me.tb_last_reboot.Location = New System.Drawing.Point(160, 67)
        Me.tb_last_reboot.Name = "tb_last_reboot"
        Me.tb_last_reboot.ReadOnly = True
        Me.tb_last_reboot.Size = New System.Drawing.Size(83, 20)
        Me.tb_last_reboot.TabIndex = 11
        Me.tb_last_reboot.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'Label10
        '
        Me.Label10.Location = New System.Drawing.Point(101, 69)
        Me.Label10.Name = "Label10"
        Me.Label10.Size = New System.Drawing.Size(59, 20)
        Me.Label10.TabIndex = 10
        Me.Label10.Text = "last reboot"
        Me.Label10.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'tb_sample_speed
        '
        Me.tb_sample_speed.Location = New System.Drawing.Point(193, 19)
        Me.tb_sample_speed.Name = "tb_sample_speed"
        Me.tb_sample_speed.ReadOnly = True
        Me.tb_sample_speed.Size = New System.Drawing.Size(50, 20)
        Me.tb_sample_speed.TabIndex = 9
        Me.tb_sample_speed.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'Label6
        '
        Me.Label6.Location = New System.Drawing.Point(101, 17)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(93, 20)
        Me.Label6.TabIndex = 8
        Me.Label6.Text = "meas. samples/s"
        Me.Label6.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'Label4
        '
        Me.Label4.Font = New System.Drawing.Font("Microsoft Sans Serif", 6.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label4.Location = New System.Drawing.Point(2, 17)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(93, 20)
        Me.Label4.TabIndex = 7
        Me.Label4.Text = "response time (ms): "
        Me.Label4.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'btn_response_reset
        '
        Me.btn_response_reset.Location = New System.Drawing.Point(35, 93)
        Me.btn_response_reset.Name = "btn_response_reset"
        Me.btn_response_reset.Size = New System.Drawing.Size(40, 20)
        Me.btn_response_reset.TabIndex = 6
        Me.btn_response_reset.Text = "reset"
        '
        'Label3
        '
        Me.Label3.Location = New System.Drawing.Point(8, 72)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(32, 20)
        Me.Label3.TabIndex = 5
        Me.Label3.Text = "worst"
        Me.Label3.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'tb_response_worst
        '
        Me.tb_response_worst.Location = New System.Drawing.Point(40, 72)
        Me.tb_response_worst.Name = "tb_response_worst"
        Me.tb_response_worst.ReadOnly = True
        Me.tb_response_worst.Size = New System.Drawing.Size(35, 20)
        Me.tb_response_worst.TabIndex = 4
        Me.tb_response_worst.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'Label2
        '
        Me.Label2.Location = New System.Drawing.Point(8, 55)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(32, 20)
        Me.Label2.TabIndex = 3
        Me.Label2.Text = "avg."
        Me.Label2.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'tb_response_avg
        '
        Me.tb_response_avg.Location = New System.Drawing.Point(40, 55)
        Me.tb_response_avg.Name = "tb_response_avg"
        Me.tb_response_avg.ReadOnly = True
        Me.tb_response_avg.Size = New System.Drawing.Size(35, 20)
        Me.tb_response_avg.TabIndex = 2
        Me.tb_response_avg.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'best
        '
        Me.best.Location = New System.Drawing.Point(8, 40)
        Me.best.Name = "best"
        Me.best.Size = New System.Drawing.Size(32, 20)
        Me.best.TabIndex = 1
        Me.best.Text = "best"
        Me.best.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'tb_response_best
        '
        Me.tb_response_best.Location = New System.Drawing.Point(40, 40)
        Me.tb_response_best.Name = "tb_response_best"
        Me.tb_response_best.ReadOnly = True
        Me.tb_response_best.Size = New System.Drawing.Size(35, 20)
        Me.tb_response_best.TabIndex = 0
        Me.tb_response_best.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'gb_event_dig_inputs
        '
        Me.gb_event_dig_inputs.Controls.Add(Me.tb_dig_in_event_cnt1)
        Me.gb_event_dig_inputs.Controls.Add(Me.lbl_dig_in_event_counter0)
        Me.gb_event_dig_inputs.Controls.Add(Me.tb_dig_in_event_cnt0)
        Me.gb_event_dig_inputs.Controls.Add(Me.Label9)
        Me.gb_event_dig_inputs.Controls.Add(Me.tb_event_dig_in_time)
        Me.gb_event_dig_inputs.Controls.Add(Me.btn_set_event_dig_inputs)
        Me.gb_event_dig_inputs.Controls.Add(Me.cb_select_edge)
        Me.gb_event_dig_inputs.Controls.Add(Me.cb_event_select_input)
        Me.gb_event_dig_inputs.Controls.Add(Me.Label7)
        Me.gb_event_dig_inputs.Location = New System.Drawing.Point(344, 404)
        Me.gb_event_dig_inputs.Name = "gb_event_dig_inputs"
        Me.gb_event_dig_inputs.Size = New System.Drawing.Size(234, 86)
        Me.gb_event_dig_inputs.TabIndex = 14
        Me.gb_event_dig_inputs.TabStop = False
        Me.gb_event_dig_inputs.Text = "catch dig. input events"
        '
        'tb_dig_in_event_cnt1
        '
        Me.tb_dig_in_event_cnt1.Location = New System.Drawing.Point(136, 62)
        Me.tb_dig_in_event_cnt1.Name = "tb_dig_in_event_cnt1"
        Me.tb_dig_in_event_cnt1.Size = New System.Drawing.Size(38, 20)
        Me.tb_dig_in_event_cnt1.TabIndex = 9
        Me.tb_dig_in_event_cnt1.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'lbl_dig_in_event_counter0
        '
        Me.lbl_dig_in_event_counter0.Location = New System.Drawing.Point(6, 62)
        Me.lbl_dig_in_event_counter0.Name = "lbl_dig_in_event_counter0"
        Me.lbl_dig_in_event_counter0.Size = New System.Drawing.Size(90, 18)
        Me.lbl_dig_in_event_counter0.TabIndex = 8
        Me.lbl_dig_in_event_counter0.Text = "cnt0 / cnt1 / time:"
        Me.lbl_dig_in_event_counter0.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'tb_dig_in_event_cnt0
        '
        Me.tb_dig_in_event_cnt0.Location = New System.Drawing.Point(96, 62)
        Me.tb_dig_in_event_cnt0.Name = "tb_dig_in_event_cnt0"
        Me.tb_dig_in_event_cnt0.Size = New System.Drawing.Size(38, 20)
        Me.tb_dig_in_event_cnt0.TabIndex = 7
        Me.tb_dig_in_event_cnt0.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'Label9
        '
        Me.Label9.Location = New System.Drawing.Point(6, 42)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(62, 18)
        Me.Label9.TabIndex = 6
        Me.Label9.Text = "last event:"
        Me.Label9.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'tb_event_dig_in_time
        '
        Me.tb_event_dig_in_time.Font = New System.Drawing.Font("Microsoft Sans Serif", 6.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.tb_event_dig_in_time.Location = New System.Drawing.Point(175, 62)
        Me.tb_event_dig_in_time.Name = "tb_event_dig_in_time"
        Me.tb_event_dig_in_time.Size = New System.Drawing.Size(55, 18)
        Me.tb_event_dig_in_time.TabIndex = 5
        Me.tb_event_dig_in_time.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'btn_set_event_dig_inputs
        '
        Me.btn_set_event_dig_inputs.Location = New System.Drawing.Point(195, 18)
        Me.btn_set_event_dig_inputs.Name = "btn_set_event_dig_inputs"
        Me.btn_set_event_dig_inputs.Size = New System.Drawing.Size(35, 20)
        Me.btn_set_event_dig_inputs.TabIndex = 4
        Me.btn_set_event_dig_inputs.Text = "set"
        '
        'cb_select_edge
        '
        Me.cb_select_edge.Location = New System.Drawing.Point(115, 18)
        Me.cb_select_edge.Name = "cb_select_edge"
        Me.cb_select_edge.Size = New System.Drawing.Size(80, 21)
        Me.cb_select_edge.TabIndex = 3
        '
        'cb_event_select_input
        '
        Me.cb_event_select_input.Location = New System.Drawing.Point(76, 18)
        Me.cb_event_select_input.Name = "cb_event_select_input"
        Me.cb_event_select_input.Size = New System.Drawing.Size(40, 21)
        Me.cb_event_select_input.TabIndex = 1
        '
        'Label7
        '
        Me.Label7.Location = New System.Drawing.Point(4, 18)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(70, 18)
        Me.Label7.TabIndex = 0
        Me.Label7.Text = "input / edge :"
        Me.Label7.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'gb_counter_events
        '
        Me.gb_counter_events.Controls.Add(Me.lb_txt_cnt1_reached)
        Me.gb_counter_events.Controls.Add(Me.lbl_txt_cnt1_set_for)
        Me.gb_counter_events.Controls.Add(Me.tb_ct1_notify_value)
        Me.gb_counter_events.Controls.Add(Me.tb_cnt1_notify_time)
        Me.gb_counter_events.Controls.Add(Me.lb_txt_cnt0_reached)
        Me.gb_counter_events.Controls.Add(Me.lbl_txt_cnt0_set_for)
        Me.gb_counter_events.Controls.Add(Me.tb_ct0_notify_value)
        Me.gb_counter_events.Controls.Add(Me.tb_cnt0_notify_time)
        Me.gb_counter_events.Location = New System.Drawing.Point(344, 304)
        Me.gb_counter_events.Name = "gb_counter_events"
        Me.gb_counter_events.Size = New System.Drawing.Size(234, 72)
        Me.gb_counter_events.TabIndex = 15
        Me.gb_counter_events.TabStop = False
        Me.gb_counter_events.Text = "counter events"
        '
        'lb_txt_cnt1_reached
        '
        Me.lb_txt_cnt1_reached.Location = New System.Drawing.Point(110, 42)
        Me.lb_txt_cnt1_reached.Name = "lb_txt_cnt1_reached"
        Me.lb_txt_cnt1_reached.Size = New System.Drawing.Size(64, 18)
        Me.lb_txt_cnt1_reached.TabIndex = 15
        Me.lb_txt_cnt1_reached.Text = "reached at:"
        Me.lb_txt_cnt1_reached.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lbl_txt_cnt1_set_for
        '
        Me.lbl_txt_cnt1_set_for.Location = New System.Drawing.Point(2, 40)
        Me.lbl_txt_cnt1_set_for.Name = "lbl_txt_cnt1_set_for"
        Me.lbl_txt_cnt1_set_for.Size = New System.Drawing.Size(66, 18)
        Me.lbl_txt_cnt1_set_for.TabIndex = 14
        Me.lbl_txt_cnt1_set_for.Text = "cnt 1 set for:"
        Me.lbl_txt_cnt1_set_for.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'tb_ct1_notify_value
        '
        Me.tb_ct1_notify_value.Location = New System.Drawing.Point(70, 40)
        Me.tb_ct1_notify_value.Name = "tb_ct1_notify_value"
        Me.tb_ct1_notify_value.Size = New System.Drawing.Size(38, 20)
        Me.tb_ct1_notify_value.TabIndex = 12
        Me.tb_ct1_notify_value.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'tb_cnt1_notify_time
        '
        Me.tb_cnt1_notify_time.Font = New System.Drawing.Font("Microsoft Sans Serif", 6.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.tb_cnt1_notify_time.Location = New System.Drawing.Point(174, 40)
        Me.tb_cnt1_notify_time.Name = "tb_cnt1_notify_time"
        Me.tb_cnt1_notify_time.Size = New System.Drawing.Size(55, 18)
        Me.tb_cnt1_notify_time.TabIndex = 13
        Me.tb_cnt1_notify_time.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'lb_txt_cnt0_reached
        '
        Me.lb_txt_cnt0_reached.Location = New System.Drawing.Point(110, 20)
        Me.lb_txt_cnt0_reached.Name = "lb_txt_cnt0_reached"
        Me.lb_txt_cnt0_reached.Size = New System.Drawing.Size(64, 18)
        Me.lb_txt_cnt0_reached.TabIndex = 11
        Me.lb_txt_cnt0_reached.Text = "reached at:"
        Me.lb_txt_cnt0_reached.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lbl_txt_cnt0_set_for
        '
        Me.lbl_txt_cnt0_set_for.Location = New System.Drawing.Point(2, 18)
        Me.lbl_txt_cnt0_set_for.Name = "lbl_txt_cnt0_set_for"
        Me.lbl_txt_cnt0_set_for.Size = New System.Drawing.Size(66, 18)
        Me.lbl_txt_cnt0_set_for.TabIndex = 10
        Me.lbl_txt_cnt0_set_for.Text = "cnt 0 set for:"
        Me.lbl_txt_cnt0_set_for.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'tb_ct0_notify_value
        '
        Me.tb_ct0_notify_value.Location = New System.Drawing.Point(70, 18)
        Me.tb_ct0_notify_value.Name = "tb_ct0_notify_value"
        Me.tb_ct0_notify_value.Size = New System.Drawing.Size(38, 20)
        Me.tb_ct0_notify_value.TabIndex = 10
        Me.tb_ct0_notify_value.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'tb_cnt0_notify_time
        '
        Me.tb_cnt0_notify_time.BackColor = System.Drawing.SystemColors.Window
        Me.tb_cnt0_notify_time.Font = New System.Drawing.Font("Microsoft Sans Serif", 6.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.tb_cnt0_notify_time.Location = New System.Drawing.Point(174, 18)
        Me.tb_cnt0_notify_time.Name = "tb_cnt0_notify_time"
        Me.tb_cnt0_notify_time.Size = New System.Drawing.Size(55, 18)
        Me.tb_cnt0_notify_time.TabIndex = 10
        Me.tb_cnt0_notify_time.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'gb_pulses
        '
        Me.gb_pulses.Controls.Add(Me.Ctrl_pulse0)
        Me.gb_pulses.Controls.Add(Me.Ctrl_pulse1)
        Me.gb_pulses.Controls.Add(Me.Ctrl_pulse2)
        Me.gb_pulses.Location = New System.Drawing.Point(580, 404)
        Me.gb_pulses.Name = "gb_pulses"
        Me.gb_pulses.Size = New System.Drawing.Size(262, 98)
        Me.gb_pulses.TabIndex = 18
        Me.gb_pulses.TabStop = False
        Me.gb_pulses.Text = "pulses"
        '
        'Ctrl_pulse0
        '
        Me.Ctrl_pulse0.delay = 0
        Me.Ctrl_pulse0.is_active_low = 0
        Me.Ctrl_pulse0.length = 0
        Me.Ctrl_pulse0.Location = New System.Drawing.Point(4, 15)
        Me.Ctrl_pulse0.Name = "Ctrl_pulse0"
        Me.Ctrl_pulse0.number = 0
        Me.Ctrl_pulse0.output_bank = 0
        Me.Ctrl_pulse0.output_nr = 0
        Me.Ctrl_pulse0.Size = New System.Drawing.Size(255, 40)
        Me.Ctrl_pulse0.TabIndex = 0
        '
        'Ctrl_pulse1
        '
        Me.Ctrl_pulse1.delay = 0
        Me.Ctrl_pulse1.is_active_low = 0
        Me.Ctrl_pulse1.length = 0
        Me.Ctrl_pulse1.Location = New System.Drawing.Point(4, 35)
        Me.Ctrl_pulse1.Name = "Ctrl_pulse1"
        Me.Ctrl_pulse1.number = 1
        Me.Ctrl_pulse1.output_bank = 0
        Me.Ctrl_pulse1.output_nr = 0
        Me.Ctrl_pulse1.Size = New System.Drawing.Size(255, 40)
        Me.Ctrl_pulse1.TabIndex = 1
        '
        'Ctrl_pulse2
        '
        Me.Ctrl_pulse2.delay = 0
        Me.Ctrl_pulse2.is_active_low = 0
        Me.Ctrl_pulse2.length = 0
        Me.Ctrl_pulse2.Location = New System.Drawing.Point(4, 55)
        Me.Ctrl_pulse2.Name = "Ctrl_pulse2"
        Me.Ctrl_pulse2.number = 2
        Me.Ctrl_pulse2.output_bank = 0
        Me.Ctrl_pulse2.output_nr = 0
        Me.Ctrl_pulse2.Size = New System.Drawing.Size(255, 40)
        Me.Ctrl_pulse2.TabIndex = 2
        '
        'Ctrl_counter1
        '
        Me.Ctrl_counter1.Location = New System.Drawing.Point(4, 400)
        Me.Ctrl_counter1.Name = "Ctrl_counter1"
        Me.Ctrl_counter1.notify_dig_inputs = 0
        Me.Ctrl_counter1.notify_value = 0
        Me.Ctrl_counter1.notify_value_enable = IO_ctrl.eNotifyValue.off
        Me.Ctrl_counter1.pulse_nr = -1
        Me.Ctrl_counter1.Size = New System.Drawing.Size(340, 120)
        Me.Ctrl_counter1.TabIndex = 20
        Me.Ctrl_counter1.value = 0
        '
        'Ctrl_counter0
        '
        Me.Ctrl_counter0.Location = New System.Drawing.Point(4, 304)
        Me.Ctrl_counter0.Name = "Ctrl_counter0"
        Me.Ctrl_counter0.notify_dig_inputs = 0
        Me.Ctrl_counter0.notify_value = 0
        Me.Ctrl_counter0.notify_value_enable = IO_ctrl.eNotifyValue.off
        Me.Ctrl_counter0.pulse_nr = -1
        Me.Ctrl_counter0.Size = New System.Drawing.Size(340, 120)
        Me.Ctrl_counter0.TabIndex = 19
        Me.Ctrl_counter0.value = 0
        '
        'tb_diags
        '
        Me.tb_diags.Location = New System.Drawing.Point(580, 91)
        Me.tb_diags.Multiline = True
        Me.tb_diags.Name = "tb_diags"
        Me.tb_diags.ReadOnly = True
        Me.tb_diags.ScrollBars = System.Windows.Forms.ScrollBars.Both
        Me.tb_diags.Size = New System.Drawing.Size(262, 152)
        Me.tb_diags.TabIndex = 10
        '
        'main_form
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(844, 511)
        Me.Controls.Add(Me.Ctrl_counter1)
        Me.Controls.Add(Me.Ctrl_counter0)
        Me.Controls.Add(Me.gb_pulses)
        Me.Controls.Add(Me.gb_counter_events)
        Me.Controls.Add(Me.gb_event_dig_inputs)
        Me.Controls.Add(Me.gb_response_time)
        Me.Controls.Add(Me.tb_diags)
        Me.Controls.Add(Me.gb_connection)
        Me.Controls.Add(Me.Pic_USB_IO)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "main_form"
        Me.Text = "USB I/O controller demo V1.3.0"
        CType(Me.Pic_USB_IO, System.ComponentModel.ISupportInitialize).EndInit()
        Me.gb_connection.ResumeLayout(False)
        Me.gb_connection.PerformLayout()
        Me.gb_response_time.ResumeLayout(False)
        Me.gb_response_time.PerformLayout()
        Me.gb_event_dig_inputs.ResumeLayout(False)
        Me.gb_event_dig_inputs.PerformLayout()
        Me.gb_counter_events.ResumeLayout(False)
        Me.gb_counter_events.PerformLayout()
        Me.gb_pulses.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

End Class
