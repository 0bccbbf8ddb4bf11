Namespace Util.Timing

Module Timing
    ''' <summary>
    ''' Handles a tick counter that wraps from MaxValue to MinValue. On a wrap, T2 becomes the
    ''' elapsed time and T1 becomes zero, so T2 - T1 stays the elapsed time. Example:
    ''' T1 = MaxValue-10 and T2 = MinValue+5 give T1 = 0, T2 = 16 and 16 ms elapsed.
    ''' </summary>
    Public Sub NormalizeSysTicks(ByRef T1 As Int32, ByRef T2 As Int32)
        If T2 < T1 Then
            'the counter passed MaxValue and went on from MinValue,
            'so the ticks since T1 are T2 - T1 plus the full range
            'of the counter. Only time since start is wanted, so
            'T2 carries the elapsed time, at most MaxValue, and T1 is set to zero
            T2 = CInt(Math.Min(CLng(T2) - CLng(T1) + CLng(UInt32.MaxValue) + 1L, Int32.MaxValue))
            T1 = 0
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
    ''' Sums in Int64 so the addition cannot overflow, then wraps past MaxValue on to MinValue, as
    ''' the tick counter does and NormalizeSysTicks expects. Example: MaxValue + 5 gives MinValue + 4.
    ''' </summary>
    Public Function Add(ByVal T1MS As Int32, ByVal T2MS As Int32) As Int32
        Dim T1 As Int64
        Dim T2 As Int64
        Dim TTotal As Int64
        T1 = T1MS
        T2 = T2MS
        TTotal = T1 + T2
        If TTotal > Int32.MaxValue Then
            TTotal -= UInt32.MaxValue
            TTotal -= 1
        End If
        Return TTotal
    End Function

End Module

End Namespace
