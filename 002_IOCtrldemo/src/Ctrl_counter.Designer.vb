Partial Class ctrl_counter
    Inherits System.Windows.Forms.UserControl

    'UserControl overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    Private WithEvents gb_timer As System.Windows.Forms.GroupBox
    Private WithEvents tb_value As cThreadsafeTextbox
    Private WithEvents GroupBox2 As System.Windows.Forms.GroupBox
    Private WithEvents Label2 As System.Windows.Forms.Label
    Private WithEvents btn_reset As System.Windows.Forms.Button
    Private WithEvents tb_notify_value As cThreadsafeTextbox
    Friend WithEvents cb_notify_event_digio As System.Windows.Forms.CheckBox
    Private WithEvents btn_update_notify_value As System.Windows.Forms.Button
    Friend WithEvents cb_value_is_delta As System.Windows.Forms.CheckBox
    Friend WithEvents cb_notify_value_enabled As System.Windows.Forms.CheckBox
    Friend WithEvents cb_fire_pulse As System.Windows.Forms.CheckBox
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        gb_timer = New System.Windows.Forms.GroupBox
        cb_notify_event_digio = New System.Windows.Forms.CheckBox
        btn_reset = New System.Windows.Forms.Button
        Label2 = New System.Windows.Forms.Label
        GroupBox2 = New System.Windows.Forms.GroupBox
        cb_fire_pulse = New System.Windows.Forms.CheckBox
        cb_notify_value_enabled = New System.Windows.Forms.CheckBox
        cb_value_is_delta = New System.Windows.Forms.CheckBox
        tb_notify_value = New cThreadsafeTextbox
        btn_update_notify_value = New System.Windows.Forms.Button
        tb_value = New cThreadsafeTextbox
        gb_timer.SuspendLayout()
        GroupBox2.SuspendLayout()
        Me.SuspendLayout()
        '
        'gb_timer
        '
        gb_timer.Controls.Add(cb_notify_event_digio)
        gb_timer.Controls.Add(btn_reset)
        gb_timer.Controls.Add(Label2)
        gb_timer.Controls.Add(GroupBox2)
        gb_timer.Controls.Add(tb_value)
        gb_timer.Location = New System.Drawing.Point(0, 0)
        gb_timer.Name = "gb_timer"
        gb_timer.Size = New System.Drawing.Size(336, 96)
        gb_timer.TabIndex = 0
        gb_timer.TabStop = False
        gb_timer.Text = "Timer xx (@ Dig in x)"
        '
        'cb_notify_event_digio
        '
        cb_notify_event_digio.Location = New System.Drawing.Point(8, 56)
        cb_notify_event_digio.Name = "cb_notify_event_digio"
        cb_notify_event_digio.Size = New System.Drawing.Size(168, 24)
        cb_notify_event_digio.TabIndex = 14
        cb_notify_event_digio.Text = "time stamp dig. input events"
        '
        'btn_reset
        '
        btn_reset.Location = New System.Drawing.Point(128, 24)
        btn_reset.Name = "btn_reset"
        btn_reset.Size = New System.Drawing.Size(40, 24)
        btn_reset.TabIndex = 13
        btn_reset.Text = "reset"
        '
        'Label2
        '
        Label2.Location = New System.Drawing.Point(8, 24)
        Label2.Name = "Label2"
        Label2.Size = New System.Drawing.Size(64, 20)
        Label2.TabIndex = 8
        Label2.Text = "timer value"
        Label2.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'GroupBox2
        '
        GroupBox2.Controls.Add(cb_fire_pulse)
        GroupBox2.Controls.Add(cb_notify_value_enabled)
        GroupBox2.Controls.Add(cb_value_is_delta)
        GroupBox2.Controls.Add(tb_notify_value)
        GroupBox2.Controls.Add(btn_update_notify_value)
        GroupBox2.Location = New System.Drawing.Point(176, 10)
        GroupBox2.Name = "GroupBox2"
        GroupBox2.Size = New System.Drawing.Size(156, 80)
        GroupBox2.TabIndex = 7
        GroupBox2.TabStop = False
        GroupBox2.Text = "notify when value reached"
        '
        'cb_fire_pulse
        '
        cb_fire_pulse.Location = New System.Drawing.Point(64, 32)
        cb_fire_pulse.Name = "cb_fire_pulse"
        cb_fire_pulse.Size = New System.Drawing.Size(80, 16)
        cb_fire_pulse.TabIndex = 14
        cb_fire_pulse.Text = "fire pulse"
        '
        'cb_notify_value_enabled
        '
        cb_notify_value_enabled.Location = New System.Drawing.Point(8, 56)
        cb_notify_value_enabled.Name = "cb_notify_value_enabled"
        cb_notify_value_enabled.Size = New System.Drawing.Size(64, 16)
        cb_notify_value_enabled.TabIndex = 13
        cb_notify_value_enabled.Text = "enabled"
        '
        'cb_value_is_delta
        '
        cb_value_is_delta.Location = New System.Drawing.Point(64, 16)
        cb_value_is_delta.Name = "cb_value_is_delta"
        cb_value_is_delta.Size = New System.Drawing.Size(80, 16)
        cb_value_is_delta.TabIndex = 12
        cb_value_is_delta.Text = "is relative"
        '
        'tb_notify_value
        '
        tb_notify_value.Location = New System.Drawing.Point(8, 16)
        tb_notify_value.Name = "tb_notify_value"
        tb_notify_value.Size = New System.Drawing.Size(50, 20)
        tb_notify_value.TabIndex = 4
        tb_notify_value.Text = ""
        tb_notify_value.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'btn_update_notify_value
        '
        btn_update_notify_value.Location = New System.Drawing.Point(72, 56)
        btn_update_notify_value.Name = "btn_update_notify_value"
        btn_update_notify_value.Size = New System.Drawing.Size(72, 20)
        btn_update_notify_value.TabIndex = 12
        btn_update_notify_value.Text = "update"
        '
        'tb_value
        '
        tb_value.Location = New System.Drawing.Point(72, 24)
        tb_value.Name = "tb_value"
        tb_value.ReadOnly = True
        tb_value.Size = New System.Drawing.Size(50, 20)
        tb_value.TabIndex = 2
        tb_value.Text = ""
        tb_value.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'ctrl_counter
        '
        Me.Controls.Add(gb_timer)
        Me.Name = "ctrl_counter"
        Me.Size = New System.Drawing.Size(376, 120)
        gb_timer.ResumeLayout(False)
        GroupBox2.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

End Class
