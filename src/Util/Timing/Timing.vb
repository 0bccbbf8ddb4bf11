Namespace Util.Timing

Module Timing
    ''' <summary>
    ''' Handles a tick counter that wraps and restarts from zero. Moving T1 back by MaxValue+1 keeps
    ''' T2 - T1 as elapsed time. Example: T1 = MaxValue-10 and T2 = 5 give T1 = -11 and 16 ms
    ''' elapsed.
    ''' </summary>
    Public Sub NormalizeSysTicks(ByRef T1 As Int32, ByRef T2 As Int32)
        If T2 < T1 Then
            'the maximum T2 can be is system ticks since StartTime
            'so lets take T1 + t2 where t2 is system ticks after
            'the wrap around. Then since only time since start is
            'wanted instead of ticks since start, then the negative
            'of t1 will be the comparison value on T2
            T1 -= Int32.MaxValue
            T1 -= 1
        End If
    End Sub

    Public Function NowMS() As Int32
        Return Environment.TickCount
    End Function

    Public Function TotalMS(ByVal StartMS As Int32) As Int32
        Dim NowTime As Int32
        NowTime = NowMS()
        NormalizeSysTicks(StartMS, NowTime)
        Return NowTime - StartMS
    End Function

    ''' <summary>
    ''' Sums in Int64 so the addition cannot overflow, then wraps past MaxValue the same way
    ''' NormalizeSysTicks expects. Example: MaxValue + 5 gives 4.
    ''' </summary>
    Public Function Add(ByVal T1MS As Int32, ByVal T2MS As Int32) As Int32
        Dim T1 As Int64
        Dim T2 As Int64
        Dim TTotal As Int64
        T1 = T1MS
        T2 = T2MS
        TTotal = T1 + T2
        If TTotal > Int32.MaxValue Then
            TTotal -= Int32.MaxValue
            TTotal -= 1
        End If
        Return TTotal
    End Function

End Module

End Namespace
