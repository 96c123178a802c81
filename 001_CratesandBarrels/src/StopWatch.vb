Namespace Org.Mentalis.Utilities

    ''' <summary>
    ''' A high-resolution clock. Peek gives the time since construction or the last Reset in units
    ''' of 0.1 ms, so Peek * 0.0001 is seconds.
    ''' </summary>
    Public Class StopWatch
        Private m_startTime As Long

        Public Sub New()
            Me.Reset()
        End Sub

        Public Sub Reset()
            m_startTime = System.Diagnostics.Stopwatch.GetTimestamp()
        End Sub

        Public Function Peek() As Long
            Return CLng((System.Diagnostics.Stopwatch.GetTimestamp() - m_startTime) * 10000.0 / System.Diagnostics.Stopwatch.Frequency)
        End Function
    End Class

End Namespace
