Partial Public Class ctrl_pulse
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

    Friend WithEvents btn_set As System.Windows.Forms.Button
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents tb_pulse_nr As System.Windows.Forms.TextBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents cb_ist_active_low As System.Windows.Forms.CheckBox
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents tb_pulse_duration As System.Windows.Forms.TextBox
    Friend WithEvents tb_pulse_delay As System.Windows.Forms.TextBox
    Friend WithEvents Button1 As System.Windows.Forms.Button
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents tb_output As System.Windows.Forms.TextBox
    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.btn_set = New System.Windows.Forms.Button
        Me.Label1 = New System.Windows.Forms.Label
        Me.tb_pulse_nr = New System.Windows.Forms.TextBox
        Me.Label2 = New System.Windows.Forms.Label
        Me.cb_ist_active_low = New System.Windows.Forms.CheckBox
        Me.Label3 = New System.Windows.Forms.Label
        Me.Label4 = New System.Windows.Forms.Label
        Me.tb_pulse_duration = New System.Windows.Forms.TextBox
        Me.tb_pulse_delay = New System.Windows.Forms.TextBox
        Me.Button1 = New System.Windows.Forms.Button
        Me.Label5 = New System.Windows.Forms.Label
        Me.tb_output = New System.Windows.Forms.TextBox
        Me.SuspendLayout()
        '
        'btn_set
        '
        Me.btn_set.Location = New System.Drawing.Point(185, 20)
        Me.btn_set.Name = "btn_set"
        Me.btn_set.Size = New System.Drawing.Size(30, 20)
        Me.btn_set.TabIndex = 0
        Me.btn_set.Text = "set"
        '
        'Label1
        '
        Me.Label1.Location = New System.Drawing.Point(0, 0)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(25, 20)
        Me.Label1.TabIndex = 1
        Me.Label1.Text = "nr:"
        Me.Label1.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'tb_pulse_nr
        '
        Me.tb_pulse_nr.Location = New System.Drawing.Point(0, 20)
        Me.tb_pulse_nr.Name = "tb_pulse_nr"
        Me.tb_pulse_nr.ReadOnly = True
        Me.tb_pulse_nr.Size = New System.Drawing.Size(20, 20)
        Me.tb_pulse_nr.TabIndex = 2
        Me.tb_pulse_nr.Text = "0"
        Me.tb_pulse_nr.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'Label2
        '
        Me.Label2.Location = New System.Drawing.Point(55, 0)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(45, 20)
        Me.Label2.TabIndex = 3
        Me.Label2.Text = "act. low"
        Me.Label2.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'cb_ist_active_low
        '
        Me.cb_ist_active_low.CheckAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.cb_ist_active_low.Location = New System.Drawing.Point(55, 20)
        Me.cb_ist_active_low.Name = "cb_ist_active_low"
        Me.cb_ist_active_low.Size = New System.Drawing.Size(45, 20)
        Me.cb_ist_active_low.TabIndex = 4
        '
        'Label3
        '
        Me.Label3.Location = New System.Drawing.Point(100, 0)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(40, 20)
        Me.Label3.TabIndex = 5
        Me.Label3.Text = "delay"
        Me.Label3.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'Label4
        '
        Me.Label4.Location = New System.Drawing.Point(140, 0)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(40, 20)
        Me.Label4.TabIndex = 6
        Me.Label4.Text = "length"
        Me.Label4.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'tb_pulse_duration
        '
        Me.tb_pulse_duration.Location = New System.Drawing.Point(140, 20)
        Me.tb_pulse_duration.Name = "tb_pulse_duration"
        Me.tb_pulse_duration.Size = New System.Drawing.Size(40, 20)
        Me.tb_pulse_duration.TabIndex = 7
        Me.tb_pulse_duration.Text = "0"
        Me.tb_pulse_duration.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'tb_pulse_delay
        '
        Me.tb_pulse_delay.Location = New System.Drawing.Point(100, 20)
        Me.tb_pulse_delay.Name = "tb_pulse_delay"
        Me.tb_pulse_delay.Size = New System.Drawing.Size(40, 20)
        Me.tb_pulse_delay.TabIndex = 8
        Me.tb_pulse_delay.Text = "0"
        Me.tb_pulse_delay.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'Button1
        '
        Me.Button1.Location = New System.Drawing.Point(215, 20)
        Me.Button1.Name = "Button1"
        Me.Button1.Size = New System.Drawing.Size(35, 20)
        Me.Button1.TabIndex = 9
        Me.Button1.Text = "fire"
        '
        'Label5
        '
        Me.Label5.Location = New System.Drawing.Point(25, 0)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(25, 20)
        Me.Label5.TabIndex = 10
        Me.Label5.Text = "ch:"
        Me.Label5.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'tb_output
        '
        Me.tb_output.Location = New System.Drawing.Point(25, 20)
        Me.tb_output.Name = "tb_output"
        Me.tb_output.Size = New System.Drawing.Size(20, 20)
        Me.tb_output.TabIndex = 11
        Me.tb_output.Text = "0"
        Me.tb_output.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'ctrl_pulse
        '
        Me.Controls.Add(Me.tb_output)
        Me.Controls.Add(Me.Label5)
        Me.Controls.Add(Me.Button1)
        Me.Controls.Add(Me.tb_pulse_delay)
        Me.Controls.Add(Me.tb_pulse_duration)
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.cb_ist_active_low)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.tb_pulse_nr)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.btn_set)
        Me.Name = "ctrl_pulse"
        Me.Size = New System.Drawing.Size(264, 40)
        Me.ResumeLayout(False)

    End Sub

End Class
