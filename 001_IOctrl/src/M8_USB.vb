' Khai báo ID thiết bị của thiết bị truyền thông
Module M8_USB_ID
    ''' <summary>
    ''' Holds the ID strings that FTDI_direct.ListCompatibleDevices compares, as exact text, against
    ''' Hex of each device's ID, plus the enums, structures and delegates for input-change, timer
    ''' and diagnostics notifications, where each Str structure pairs an enabled flag with its
    ''' handler.
    ''' </summary>
    Public Const LIGHTNING_SERIES As String = "403E1C0"
    Public Const TIMING_PROC As String = "403E1C1"
    Public Const USB_IO As String = "403E1C2"
    Public Const AVR_PROGGER As String = "403E1C3"
    Public Const SASCI As String = "403E1C4"
End Module

''' <summary>
''' The change_type field of StrInputChangeEvent holds this value.
''' </summary>
Public Enum eInputChange
    to_on
    to_off
    any_change
End Enum

Public Enum eRebootSource
    Clr
    ResetButton
    User
    PowerDip
    WatchDog
    JTAG
    PwrOn
    NoData
End Enum

Public Structure IO_Ctrl_properties
    Dim nr_dig_in_banks As Integer
    Dim nr_dig_out_banks As Integer
    Dim nr_counters As Integer
    Dim nr_pulses As Integer
End Structure

''' <summary>
''' notify_value_enable takes off, value or delta from eNotifyValue.
''' </summary>
Public Structure IO_Ctrl_timer
    Dim value As Integer
    Dim notify_value As Integer
    Dim notify_value_enable As eNotifyValue
    Dim notify_dig_in_enable As Byte
    Dim nr_bytes As Integer
End Structure

Public Delegate Sub InputChangeEvent(ByVal i_bank_nr As Integer, ByVal i_input_nr As Integer, ByVal i_input_state As Integer, i_timestamp() As Integer)
Public Structure StrInputChangeEvent
    Dim enabled As Boolean
    Dim handler As InputChangeEvent
    Dim change_type As eInputChange
End Structure

Public Delegate Sub AnyInputChangeEvent(ByVal i_bank_value() As Byte, ByVal i_change_mask() As Byte, i_timestamp() As Integer)
Public Structure StrAnyInputChangeEvent
    Dim enabled As Boolean
    Dim handler As AnyInputChangeEvent
End Structure

''' <summary>
''' TimerValueEvent is declared further down, which VB allows at module level.
''' </summary>
Public Structure StrTimerValueEvent
    Dim enabled As Boolean
    Dim handler As TimerValueEvent
End Structure

Public Delegate Sub TimerValueEvent(ByVal i_timer_number As Integer, ByVal i_timer_value As Integer)

Public Enum eNotifyValue
    off
    value
    delta
End Enum

''' <summary>
''' These delegate types are parameterless and by-reference string callbacks for diagnostics text.
''' </summary>
Public Delegate Sub DlHandleClearDiagsText()
Public Delegate Sub DlHandleAddDiagsText(ByRef i_diags_text As String)
