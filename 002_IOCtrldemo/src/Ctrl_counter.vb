Option Strict On
Option Explicit On 

Public Class cThreadsafeTextbox
    Inherits TextBox

    Public Overrides Property Text() As String
        Get
            ' The getter is not marshalled to the UI thread.
            Return MyBase.Text
        End Get
        Set(ByVal value As String)
            ' BeginInvoke queues the assignment on the UI thread and returns at once, so a read of
            ' Text just after a worker-thread set may still return the old value. It needs the
            ' control's handle to exist.
            If Me.InvokeRequired Then
                Dim d As New TextDelegate(AddressOf SafeSetText)
                Me.BeginInvoke(d, New Object() {value})
            Else
                MyBase.Text = value
            End If
        End Set
    End Property
    Private Delegate Sub TextDelegate(ByRef text As String)

    ''' <summary>
    ''' Null or empty input is dropped before any UI-thread call is queued. The argument passed
    ''' through BeginInvoke is an array element, so the caller's variable is never written back.
    ''' </summary>
    Public Sub AppendText(ByRef iText As String)

        If (Not String.IsNullOrEmpty(iText)) Then

            If (Me.InvokeRequired) Then

                'Delegate
                Dim d As New TextDelegate(AddressOf SafeAppendText)
                Me.BeginInvoke(d, New Object() {iText})

            Else

                MyBase.AppendText(iText)

            End If

        End If

    End Sub

    Private Sub SafeSetText(ByRef text As String)
        MyBase.Text = text
    End Sub

    Private Sub SafeAppendText(ByRef text As String)
        MyBase.AppendText(text)
    End Sub

End Class

''' <summary>
''' gui to view and manage the counter data coming from the get status 
''' by managing a void management of all the variables in IO_ctrl
''' </summary>
''' <remarks></remarks>
Public Class ctrl_counter

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

    End Sub

    Private Structure IO_Ctrl_timer
        Dim value As Integer
        Dim notify_value As Integer
        Dim notify_value_enable As IO_ctrl.eNotifyValue
        Dim notify_dig_in_enable As Integer
        Dim nr_bytes As Integer
        Dim pulse_nr As Integer
    End Structure

    Private m_counter As IO_Ctrl_timer
 
    Public Event FirePulseOnCompareChanged(ByVal i_sender As Object, ByVal i_enabled As Integer, ByVal i_pulse_nr As Integer)
    Public Event AssertCounterCompareSettings(ByVal i_sender As Object, ByVal i_notify As IO_ctrl.eNotifyValue, ByVal i_compare_value As Integer)
    Public Event TimeStampDigInputEventChanged(ByVal i_sender As Object, ByVal i_enabled As Integer)
    Public Event ResetTimer(ByVal i_sender As Object)

    Private Sub ctrl_counter_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        SetControlEnable(False)
        ' The field is set directly, so the checkbox keeps its designer text. -1 marks no pulse
        ' number, since the property only shows numbers >= 0.
        m_counter.pulse_nr = -1
    End Sub

    ''' <summary>
    ''' change the Text of the groupbox
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides Property Text() As String
        Get
            ' The control's Text is routed to the group box caption.
            Return gb_timer.Text
        End Get
        Set(ByVal value As String)
            gb_timer.Text = value
        End Set
    End Property

    ''' <summary>
    ''' same commands done at ctrl_io
    ''' are value which has to be changed locally
    ''' </summary>
    ''' <remarks></remarks>
    Public Property notify_dig_inputs() As Integer
        Get
            Return m_counter.notify_dig_in_enable
        End Get
        Set(ByVal value As Integer)
            m_counter.notify_dig_in_enable = value
            UpdateGui()
        End Set
    End Property

    Public Property notify_value_enable() As IO_ctrl.eNotifyValue
        Get
            Return m_counter.notify_value_enable
        End Get
        Set(ByVal value As IO_ctrl.eNotifyValue)
            m_counter.notify_value_enable = value
            UpdateGui()
        End Set
    End Property

    Public Property notify_value() As Integer
        Get
            Return m_counter.notify_value
        End Get
        Set(ByVal value As Integer)

            m_counter.notify_value = value
            ' Setting the compare value from outside turns relative (delta) mode into
            ' absolute (value). UpdateGui is not called here, so the checkboxes keep their shown
            ' state.
            If (m_counter.notify_value_enable = IO_ctrl.eNotifyValue.delta) Then
                m_counter.notify_value_enable = IO_ctrl.eNotifyValue.value
            End If

            tb_notify_value.Text = m_counter.notify_value.ToString
        End Set
    End Property

    Public Property value() As Integer
        Get
            Return m_counter.value
        End Get
        Set(ByVal value As Integer)
            m_counter.value = value
            tb_value.Text = m_counter.value.ToString
        End Set
    End Property

    Public Property pulse_nr() As Integer
        Get
            Return m_counter.pulse_nr
        End Get
        Set(ByVal value As Integer)
            m_counter.pulse_nr = value

            Select Case m_counter.pulse_nr
                Case Is >= 0
                    Me.cb_fire_pulse.Text = "fire pulse " + CStr(m_counter.pulse_nr)
                Case Else
                    Me.cb_fire_pulse.Text = "fire pulse "
            End Select
        End Set
    End Property

    Private Sub btn_reset_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btn_reset.Click
        m_counter.value = 0
        tb_value.Text = m_counter.value.ToString

        RaiseEvent ResetTimer(Me)
    End Sub

    ''' <summary>
    ''' assert a change in the compare counter value
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub btn_set_notify_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btn_update_notify_value.Click
        ' Val takes the leading number and CInt rounds it, for example "12abc" -> 12, "" -> 0 and
        ' "2.5" -> 2. A value outside the Integer range is rejected: nothing is sent.
        Try
            m_counter.notify_value = CInt(Val(tb_notify_value.Text))
        Catch ex As OverflowException
            Exit Sub
        End Try
        RaiseEvent AssertCounterCompareSettings(Me, notify_value_enable, notify_value)
    End Sub

    ''' <summary>
    '''  handle any change in the compare value
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub tb_notify_value_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles tb_notify_value.KeyPress

        ' KeyPress runs before the typed key reaches the box, so this parses the text as it was
        ' before this key. Enter adds nothing, so on Enter it is the full entry. A value outside
        ' the Integer range is rejected.
        Try
            m_counter.notify_value = CInt(Val(tb_notify_value.Text))
        Catch ex As OverflowException
            Exit Sub
        End Try

        If (e.KeyChar = ChrW(Keys.Enter)) Then
            RaiseEvent AssertCounterCompareSettings(Me, notify_value_enable, notify_value)
        End If
    End Sub

    Private Sub cb_notify_event_digio_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cb_notify_event_digio.Click

        If (cb_notify_event_digio.Checked = True) Then
            m_counter.notify_dig_in_enable = 1
        Else
            m_counter.notify_dig_in_enable = 0
        End If

        RaiseEvent TimeStampDigInputEventChanged(Me, notify_dig_inputs)
    End Sub

    Private Sub UpdateGui()

        ' Any nonzero value counts as enabled.
        If (m_counter.notify_dig_in_enable = 0) Then
            cb_notify_event_digio.Checked = False
        Else
            cb_notify_event_digio.Checked = True
        End If

        ' Setting Checked from code does not raise the Click handlers below, so this refresh
        ' raises no events.
        Select Case m_counter.notify_value_enable
            Case IO_ctrl.eNotifyValue.off
                Me.SetControlEnable(False)
                cb_notify_value_enabled.Checked = False

            Case IO_ctrl.eNotifyValue.value
                Me.SetControlEnable(True)
                cb_notify_value_enabled.Checked = True
                cb_value_is_delta.Checked = False

            Case IO_ctrl.eNotifyValue.delta
                Me.SetControlEnable(True)
                cb_notify_value_enabled.Checked = True
                cb_value_is_delta.Checked = True

        End Select

    End Sub

    ''' <summary>
    ''' click on the cb enable notify to disable at all all the settings (regarding the value)
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub cb_notify_value_enabled_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cb_notify_value_enabled.Click
        ' Only disabling notifies listeners at once. Enabling takes effect on the next update
        ' click or Enter in the value box.
        If (cb_notify_value_enabled.Checked = False) Then
            m_counter.notify_value_enable = IO_ctrl.eNotifyValue.off
            RaiseEvent AssertCounterCompareSettings(Me, notify_value_enable, notify_value)
        Else
            If (cb_value_is_delta.Checked = False) Then
                m_counter.notify_value_enable = IO_ctrl.eNotifyValue.value
            Else
                m_counter.notify_value_enable = IO_ctrl.eNotifyValue.delta
            End If
        End If
        UpdateGui()
    End Sub

    ''' <summary>
    ''' enable or disable the user control buttons
    ''' </summary>
    ''' <param name="i_enable_disable"></param>
    ''' <remarks></remarks>
    Private Sub SetControlEnable(ByVal i_enable_disable As Boolean)
        ' Only the update button is affected; the value box and checkboxes stay usable.
        If (i_enable_disable = False) Then
            btn_update_notify_value.Enabled = False
        Else
            btn_update_notify_value.Enabled = True
        End If
    End Sub

    Private Sub cb_value_is_delta_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cb_value_is_delta.Click

        ' This changes the mode locally only: no event is raised and UpdateGui is not called.
        If (cb_notify_value_enabled.Checked = False) Then
            m_counter.notify_value_enable = IO_ctrl.eNotifyValue.off
        Else
            If (cb_value_is_delta.Checked = False) Then
                m_counter.notify_value_enable = IO_ctrl.eNotifyValue.value
            Else
                m_counter.notify_value_enable = IO_ctrl.eNotifyValue.delta
            End If
        End If
    End Sub

    ''' <summary>
    ''' enable-disable and fire pulse when the timer counter reach the target value
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub cb_fire_pulse_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cb_fire_pulse.Click
        Dim enable As Integer
        ' setting TRUE on check
        If (cb_fire_pulse.Checked = False) Then
            enable = 0
        Else
            enable = 1
        End If

        ' pulse_nr is still -1 here if it was never set.
        RaiseEvent FirePulseOnCompareChanged(Me, enable, pulse_nr)
    End Sub

End Class
