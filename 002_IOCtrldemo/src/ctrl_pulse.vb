Partial Public Class ctrl_pulse

    Public Sub New()
        MyBase.New()

        InitializeComponent()
    End Sub

    Event SettingsApplied(ByVal i_pulse_nr As Integer, _
        ByVal i_bank_nr As Integer, _
        ByVal i_output_nr As Integer, _
        ByVal i_is_falling_edge As Integer, _
        ByVal i_delay_ms As Integer, _
        ByVal i_length_ms As Integer)

    Event FirePulse(ByVal i_pulse_nr As Integer)

    Property number() As Integer
        Get
            ' CInt throws on empty or non-numeric text, and the same holds for the delay, length
            ' and output_nr getters; btn_set then does not raise SettingsApplied.
            Return CInt(tb_pulse_nr.Text)
        End Get
        Set(ByVal Value As Integer)
            tb_pulse_nr.Text = Value.ToString
        End Set

    End Property

    ''' <summary>
    ''' The getter returns only 1 or 0, while the setter treats any nonzero value as checked.
    ''' </summary>
    Property is_active_low() As Integer
        Get
            If cb_ist_active_low.Checked = True Then
                Return (1)
            Else
                Return (0)
            End If
        End Get
        Set(ByVal Value As Integer)
            If Value = 0 Then
                cb_ist_active_low.Checked = False
            Else
                cb_ist_active_low.Checked = True
            End If
        End Set
    End Property


    Property delay() As Integer
        Get
            Return CInt(tb_pulse_delay.Text)
        End Get
        Set(ByVal Value As Integer)
            tb_pulse_delay.Text = Value.ToString
        End Set
    End Property

    Property length() As Integer
        Get
            Return CInt(tb_pulse_duration.Text)
        End Get
        Set(ByVal Value As Integer)
            tb_pulse_duration.Text = Value.ToString
        End Set
    End Property

    ''' <summary>
    ''' No textbox shows the bank, so it is set only from code and stays 0 until then.
    ''' </summary>
    Dim m_output_bank As Integer = 0
    Property output_bank() As Integer
        Get
            Return (m_output_bank)
        End Get
        Set(ByVal Value As Integer)
            m_output_bank = Value
        End Set
    End Property

    Property output_nr() As Integer
        Get
            Return CInt(tb_output.Text)
        End Get
        Set(ByVal Value As Integer)
            tb_output.Text = Value.ToString
        End Set
    End Property

    Private Sub btn_set_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btn_set.Click
        ' Active-low travels as 1 or 0 in the i_is_falling_edge slot, and the bank comes from
        ' m_output_bank rather than from any field on the panel. A box without a number is
        ' rejected: the settings are not applied.
        Try
            RaiseEvent SettingsApplied(number, output_bank, output_nr, is_active_low, delay, length)
        Catch ex As InvalidCastException
        Catch ex As OverflowException
        End Try
    End Sub

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        RaiseEvent FirePulse(number)
    End Sub
End Class
