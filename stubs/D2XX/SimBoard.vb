' Part of the D2XX stand-in (see D2XX_mod.vb): the simulated devices on the bench.
' SimDevice is one FTDI device as the driver sees it. It carries bytes: a queue towards the host,
' and a line buffer from the host in which each CR ends a command. It keeps the DTR and RTS lines
' and answers nothing. SimBoard is a USB-IO board behind such a device.
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Threading

Public Class SimDevice
    Public info As StrDeviceInfoNode
    Public dtr As Boolean
    Public rts As Boolean
    Private ReadOnly m_to_host As New Queue(Of Byte)
    Private ReadOnly m_from_host As New StringBuilder

    Public Sub New(ByVal i_id As Integer, ByVal i_serial As String, ByVal i_description As String)
        info.ID = i_id
        info.SerialNumber = i_serial
        info.Description = i_description
    End Sub

    Public Sub Receive(ByVal i_text As String)
        SyncLock m_from_host
            For Each c As Char In i_text
                If c = vbCr Then
                    Dim command As String = m_from_host.ToString
                    m_from_host.Length = 0
                    If command <> "" Then HandleCommand(command)
                ElseIf c <> vbLf Then
                    m_from_host.Append(c)
                End If
            Next
        End SyncLock
    End Sub

    Protected Overridable Sub HandleCommand(ByVal i_command As String)
    End Sub

    ''' <summary>
    ''' Queues one reply or event for the host, ended by CR LF, one byte per character.
    ''' </summary>
    Protected Sub Send(ByVal i_line As String)
        SyncLock m_to_host
            For Each b As Byte In Encoding.GetEncoding("iso-8859-1").GetBytes(i_line & vbCrLf)
                m_to_host.Enqueue(b)
            Next
        End SyncLock
    End Sub

    Public Function BytesToHost() As Integer
        SyncLock m_to_host
            Return m_to_host.Count
        End SyncLock
    End Function

    Public Function Read(ByVal o_buffer() As Byte, ByVal i_count As Integer) As Integer
        SyncLock m_to_host
            Dim n As Integer = Math.Min(Math.Min(i_count, m_to_host.Count), o_buffer.Length)
            For i As Integer = 0 To n - 1
                o_buffer(i) = m_to_host.Dequeue()
            Next
            Return n
        End SyncLock
    End Function

    Public Sub Purge(ByVal i_mask As Integer)
        If (i_mask And FT_PURGE_RX) <> 0 Then
            SyncLock m_to_host
                m_to_host.Clear()
            End SyncLock
        End If
        If (i_mask And FT_PURGE_TX) <> 0 Then
            SyncLock m_from_host
                m_from_host.Length = 0
            End SyncLock
        End If
    End Sub
End Class

''' <summary>
''' A USB-IO board with the 411's layout: eight outputs wired to its eight inputs, two 16-bit
''' counters (counter 0 counts rising edges on input 6, counter 1 on input 7) and three pulse
''' generators. It answers the commands of IOctrl's protocol classes from its state and sends their
''' events: "!DI=xx" with "@CTn=xxxx" time stamps, and "!CTn=xxxx" when a counter reaches its
''' compare value. An unknown command is answered "?CMD:" and the command.
''' </summary>
Public Class SimBoard
    Inherits SimDevice

    Private Const NR_COUNTERS As Integer = 2
    Private Const FIRMWARE_VERSION As String = "1.1.2"

    Private Structure PulseSetting
        Dim output_nr As Integer
        Dim delay_ms As Integer
        Dim length_ms As Integer
        Dim active_low As Boolean
    End Structure

    Private ReadOnly m_type_reply As String
    Private ReadOnly m_lock As New Object
    Private ReadOnly m_samples_per_second As Integer = 10000
    Private m_outputs As Integer
    Private m_input_notify As Integer
    Private m_counter(NR_COUNTERS - 1) As Integer
    ' -1: no compare value, no pulse linked
    Private m_compare() As Integer = {-1, -1}
    Private m_fire_pulse() As Integer = {-1, -1}
    Private m_time_stamp(NR_COUNTERS - 1) As Boolean
    Private m_pulse(2) As PulseSetting
    ' Bit 0 power-on, bit 1 reset button, bit 2 power dip, bit 3 watchdog, bit 4 JTAG, bit 5 user.
    Private m_reset_source As Integer = 1

    ''' <summary>
    ''' i_type_reply Nothing makes a board that does not know the TYPE command.
    ''' </summary>
    Public Sub New(ByVal i_serial As String, ByVal i_type_reply As String)
        MyBase.New(&H403E1C2, i_serial, "USB-IO board")
        m_type_reply = i_type_reply
    End Sub

    Protected Overrides Sub HandleCommand(ByVal i_command As String)
        SyncLock m_lock
            Try
                Answer(i_command)
            Catch ex As Exception
                ' a number that does not parse or is out of range
                Send("?CMD:" & i_command)
            End Try
        End SyncLock
    End Sub

    Private Sub Answer(ByVal i_command As String)
        Select Case i_command
            Case "TYPE"
                Send(If(m_type_reply, "?CMD:TYPE"))
            Case "VER"
                Send("VER=" & FIRMWARE_VERSION)
            Case "RESSRCGET"
                Send("RESSRC=" & m_reset_source.ToString("X2"))
            Case "RESSRCCLR"
                m_reset_source = 0
                Send("RESSRC=CLR")
            Case "DIG"
                Send("DI=" & m_outputs.ToString("X2"))
            Case "DOG"
                Send("DO=" & m_outputs.ToString("X2"))
            Case "RS"
                Send("RS=" & m_samples_per_second.ToString("D5"))
            Case Else
                If i_command.StartsWith("DOA") Then
                    Dim outputs As Integer = Hex(i_command.Substring(3), &HFF)
                    Send("DO=" & outputs.ToString("X2"))
                    SetOutputs(outputs)
                ElseIf i_command.StartsWith("DIN") Then
                    m_input_notify = Hex(i_command.Substring(3), &HFF)
                    Send("DIN=" & m_input_notify.ToString("X2"))
                ElseIf i_command.StartsWith("CT") Then
                    AnswerCounter(CInt(i_command.Substring(2, 1)), i_command.Substring(3))
                ElseIf i_command.StartsWith("PULSE") Then
                    AnswerPulse(CInt(i_command.Substring(5, 1)), i_command.Substring(6))
                Else
                    Send("?CMD:" & i_command)
                End If
        End Select
    End Sub

    Private Shared Function Hex(ByVal i_digits As String, ByVal i_max As Integer) As Integer
        Dim value As Integer = Convert.ToInt32(i_digits, 16)
        If value < 0 Or value > i_max Then Throw New OverflowException(i_digits)
        Return value
    End Function

    Private Sub AnswerCounter(ByVal i_nr As Integer, ByVal i_sub As String)
        Dim ct As String = "CT" & i_nr.ToString
        Dim value As Integer = m_counter(i_nr)
        If i_sub = "G" Then
            Send(ct & "=" & value.ToString("X4"))
        ElseIf i_sub.StartsWith("A") Then
            m_counter(i_nr) = Hex(i_sub.Substring(1), &HFFFF)
            Send(ct & "=" & m_counter(i_nr).ToString("X4"))
        ElseIf i_sub.StartsWith("NEDI") Then
            m_time_stamp(i_nr) = (i_sub.Substring(4) <> "0")
            Send(ct & "NEDI=" & i_sub.Substring(4))
        ElseIf i_sub = "NVD" Then
            m_compare(i_nr) = -1
            Send(ct & "NV=D")
        ElseIf i_sub.StartsWith("NV") Then
            m_compare(i_nr) = Hex(i_sub.Substring(2), &HFFFF)
            Send(ct & "NV=" & m_compare(i_nr).ToString("X4"))
        ElseIf i_sub.StartsWith("ND") Then
            ' relative: the compare value is the counter plus the delta
            m_compare(i_nr) = (value + Hex(i_sub.Substring(2), &HFFFF)) And &HFFFF
            Send(ct & "NV=" & m_compare(i_nr).ToString("X4"))
        ElseIf i_sub = "NPD" Then
            m_fire_pulse(i_nr) = -1
            Send(ct & "NP=D")
        ElseIf i_sub.StartsWith("NPE") Then
            Dim pulse_nr As Integer = CInt(i_sub.Substring(3))
            If pulse_nr < 0 Or pulse_nr > m_pulse.Length - 1 Then Throw New OverflowException(i_sub)
            m_fire_pulse(i_nr) = pulse_nr
            Send(ct & "NP=E" & pulse_nr.ToString)
        Else
            Send("?CMD:" & ct & i_sub)
        End If
    End Sub

    Private Sub AnswerPulse(ByVal i_nr As Integer, ByVal i_sub As String)
        ' settings: bank 0, output, delay, first edge, length, second edge, 0000 and a dot
        Dim settings As Match = Regex.Match(i_sub, "^SB0O([0-7])D([0-9A-F]{4})([RF])([0-9A-F]{4})[RF]0000\.$")
        If i_sub = "R" Then
            Send("PULSE" & i_nr.ToString & "=R")
            FirePulse(i_nr)
        ElseIf settings.Success Then
            m_pulse(i_nr).output_nr = CInt(settings.Groups(1).Value)
            m_pulse(i_nr).delay_ms = Hex(settings.Groups(2).Value, &HFFFF)
            m_pulse(i_nr).active_low = (settings.Groups(3).Value = "F")
            m_pulse(i_nr).length_ms = Hex(settings.Groups(4).Value, &HFFFF)
            Send("PULSE" & i_nr.ToString & "S=" & i_sub.Substring(1))
        Else
            Send("?CMD:PULSE" & i_nr.ToString & i_sub)
        End If
    End Sub

    ''' <summary>
    ''' After its delay the pulse drives its output (low when active low) for its length.
    ''' </summary>
    Private Sub FirePulse(ByVal i_nr As Integer)
        Dim p As PulseSetting = m_pulse(i_nr)
        Dim pulse As New Thread(Sub()
                                    Thread.Sleep(p.delay_ms)
                                    DriveOutput(p.output_nr, Not p.active_low)
                                    Thread.Sleep(p.length_ms)
                                    DriveOutput(p.output_nr, p.active_low)
                                End Sub)
        pulse.IsBackground = True
        pulse.Start()
    End Sub

    Private Sub DriveOutput(ByVal i_output_nr As Integer, ByVal i_on As Boolean)
        SyncLock m_lock
            If i_on Then
                SetOutputs(m_outputs Or (1 << i_output_nr))
            Else
                SetOutputs(m_outputs And Not (1 << i_output_nr))
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' The outputs are wired to the inputs, so each changed output is a changed input: rising
    ''' edges on inputs 6 and 7 are counted, and a change on an input whose notify bit is set is
    ''' sent as an event.
    ''' </summary>
    Private Sub SetOutputs(ByVal i_outputs As Integer)
        Dim changed As Integer = m_outputs Xor i_outputs
        Dim rising As Integer = changed And i_outputs
        m_outputs = i_outputs
        For c As Integer = 0 To NR_COUNTERS - 1
            If (rising And (1 << (6 + c))) <> 0 Then Count(c)
        Next
        If (changed And m_input_notify) <> 0 Then
            Dim stamps As New List(Of String)
            For c As Integer = 0 To NR_COUNTERS - 1
                If m_time_stamp(c) Then stamps.Add("CT" & c.ToString & "=" & m_counter(c).ToString("X4"))
            Next
            Send("!DI=" & m_outputs.ToString("X2") & If(stamps.Count > 0, "@" & String.Join("&", stamps), ""))
        End If
    End Sub

    Private Sub Count(ByVal i_nr As Integer)
        m_counter(i_nr) = (m_counter(i_nr) + 1) And &HFFFF
        If m_counter(i_nr) = m_compare(i_nr) Then
            Send("!CT" & i_nr.ToString & "=" & m_counter(i_nr).ToString("X4"))
            If m_fire_pulse(i_nr) >= 0 Then FirePulse(m_fire_pulse(i_nr))
        End If
    End Sub
End Class
