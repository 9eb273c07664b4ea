Namespace starter
Module modDelaymsec
    ''' <summary>
    ''' Spins on the clock until msec pass, without pumping messages, so the calling thread stays
    ''' blocked.
    ''' </summary>
    Public Sub delay_msec(ByVal msec As Double)
        Dim startTime As DateTime = Now
        Dim elapsed As TimeSpan
        Do
            elapsed = Now - startTime
        Loop Until elapsed.TotalMilliseconds >= msec
    End Sub
End Module
End Namespace
