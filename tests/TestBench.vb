' The tests share one simulated bench (stubs/D2XX), whose boards keep their state and can be open
' through one handle at a time, so they run one after another.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Friend Module TestBench
    Friend Const BOARD_411 As String = "IO411A01"
    Friend Const BOARD_301 As String = "IO301A01"
    Friend Const BOARD_211 As String = "IO211A01"
    Friend Const BOARD_LEGACY As String = "IOLEGA01"
    Friend Const SILENT_DEVICE As String = "AVR00001"

    ''' <summary>
    ''' Connects to a board and clears what the tests change on it: input notify mask, outputs,
    ''' and per counter its value, compare value, time stamps and pulse link.
    ''' </summary>
    Friend Function ConnectBoard(ByVal i_serial As String) As Cl_IO_ctrl
        Dim controller As New Cl_IO_ctrl
        Assert.True(controller.Connect(i_serial))
        controller.SetNotifyDigInputBank(0, 0, True)
        controller.SetDigOutputBank(0, 0, True)
        For n As Integer = 0 To 1
            controller.SetCounterNotifyValue(n, eNotifyValue.off, 0, True)
            controller.SetCounterNotifyDigInputs(n, 0, True)
            controller.SetFirePulseOnCounterCompare(n, 0, 0)
            controller.SetCounterValue(n, 0, True)
        Next
        Return controller
    End Function

    ''' <summary>
    ''' Pumps the window messages until i_condition holds; False after i_timeout_ms.
    ''' </summary>
    Friend Function WaitUntil(ByVal i_condition As Func(Of Boolean), Optional ByVal i_timeout_ms As Integer = 5000) As Boolean
        Dim watch As Stopwatch = Stopwatch.StartNew()
        Do Until i_condition()
            If watch.ElapsedMilliseconds > i_timeout_ms Then Return False
            Application.DoEvents()
            Thread.Sleep(10)
        Loop
        Return True
    End Function
End Module
