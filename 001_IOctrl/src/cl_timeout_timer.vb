''' <summary>
''' Measures the milliseconds since StartMs and tells when the period given there has passed.
''' </summary>
Public Class cl_timeout_timer
    Private m_watch As New Stopwatch
    Private m_timeout_ms As Integer

    Public Sub StartMs(ByVal i_timeout_ms As Integer)
        m_timeout_ms = i_timeout_ms
        m_watch.Reset()
        m_watch.Start()
    End Sub

    Public ReadOnly Property Timeout() As Boolean
        Get
            Return m_watch.ElapsedMilliseconds >= m_timeout_ms
        End Get
    End Property

    Public Function Elapsed() As Integer
        Return CInt(m_watch.ElapsedMilliseconds)
    End Function
End Class
