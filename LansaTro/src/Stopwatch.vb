''' <summary>
''' Measures elapsed time with the Windows high-resolution performance counter, keeping three
''' independent timers in module-level state, each needing its start call first. ShowTimer and
''' ShowTimerAll log the tick difference divided by the counter frequency through EcritLog, then
''' restart, so repeated calls log lap times. GetTimerConnectionInSeconds doesn't restart and
''' truncates with integer division: 2,500,000 ticks at 1,000,000 per second gives 2, where
''' ShowTimer would log 2.5.
''' </summary>
Module Stopwatch

    Private Timer1, Timer2, Frequence As Int64
    Private TimerAll1, TimerAll2, FrequenceAll As Int64
    Declare Function QueryPerformanceCounter Lib "Kernel32" Alias _
"QueryPerformanceCounter" (ByRef X As Int64) As Int16
    Declare Function QueryPerformanceFrequency Lib "Kernel32" Alias _
"QueryPerformanceFrequency" (ByRef X As Int64) As Int16

    Public Sub StartTimer()

        QueryPerformanceCounter(Timer1)

    End Sub

    Public Sub ShowTimer()

        QueryPerformanceCounter(Timer2)
        QueryPerformanceFrequency(Frequence)
        EcritLog("Time elapsed: " & (Timer2 - Timer1) / Frequence & " seconds.")
        QueryPerformanceCounter(Timer1)

    End Sub

    Public Sub StartTimerAll()

        QueryPerformanceCounter(TimerAll1)

    End Sub

    Public Sub ShowTimerAll()

        QueryPerformanceCounter(TimerAll2)
        QueryPerformanceFrequency(FrequenceAll)
        EcritLog("Time elapsed: " & (TimerAll2 - TimerAll1) / FrequenceAll & " seconds.")
        QueryPerformanceCounter(TimerAll1)

    End Sub


    Private TimerConnection As Int64

    Public Sub StartTimerConnection()

        QueryPerformanceCounter(TimerConnection)

    End Sub

    Public Function GetTimerConnectionInSeconds() As Long

        Dim maintenant, frequenceConnexion As Int64
        QueryPerformanceCounter(maintenant)
        QueryPerformanceFrequency(frequenceConnexion)
        Return (maintenant - TimerConnection) \ frequenceConnexion

    End Function

End Module
