''' <summary>
''' Smallest, average and largest of the samples added since the last reset, e.g. reply times in
''' ms. All three are 0 before the first sample.
''' </summary>
Public Class cl_statistics
    Private m_lock As New Object
    Private m_count As Integer
    Private m_sum As Double
    Private m_min As Double
    Private m_max As Double

    Public Sub AddSample(ByVal i_value As Double)
        SyncLock m_lock
            If m_count = 0 Or i_value < m_min Then m_min = i_value
            If m_count = 0 Or i_value > m_max Then m_max = i_value
            m_sum += i_value
            m_count += 1
        End SyncLock
    End Sub

    Public Sub reset()
        SyncLock m_lock
            m_count = 0
            m_sum = 0
            m_min = 0
            m_max = 0
        End SyncLock
    End Sub

    Public ReadOnly Property min() As Double
        Get
            Return m_min
        End Get
    End Property

    Public ReadOnly Property max() As Double
        Get
            Return m_max
        End Get
    End Property

    ''' <summary>
    ''' Rounded to one decimal.
    ''' </summary>
    Public ReadOnly Property average() As Double
        Get
            SyncLock m_lock
                If m_count = 0 Then Return 0
                Return Math.Round(m_sum / m_count, 1)
            End SyncLock
        End Get
    End Property
End Class
