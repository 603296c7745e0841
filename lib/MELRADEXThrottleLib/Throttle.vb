Imports System.Threading

''' <summary>
''' Pacing of the writes to a destination computer, so that a copy keeps to the bytes per
''' millisecond that the destination's connection allows.
''' </summary>
Public Module Throttle

    Private ReadOnly m_NextWrite As New Dictionary(Of String, DateTime)

    ''' <summary>
    ''' Waits until NumBytes may be written to DestMachineUpper at LimitBytesPerMS (0 or less: no
    ''' limit). The writes to one destination follow each other at that rate, whichever thread
    ''' makes them; for example 64 KB at 16 bytes per ms take 4 seconds of the destination's time.
    ''' </summary>
    Public Sub ThrottleDestinationWrites(NumBytes As Long, LimitBytesPerMS As Double, DestMachineUpper As String)
        If LimitBytesPerMS <= 0 OrElse NumBytes <= 0 Then Return
        Dim Now As DateTime = DateTime.UtcNow
        Dim Start As DateTime
        SyncLock m_NextWrite
            Dim NextWrite As DateTime = Now
            If m_NextWrite.TryGetValue(DestMachineUpper, NextWrite) AndAlso NextWrite > Now Then Start = NextWrite Else Start = Now
            m_NextWrite(DestMachineUpper) = Start.AddMilliseconds(NumBytes / LimitBytesPerMS)
        End SyncLock
        If Start > Now Then Thread.Sleep(Start - Now)
    End Sub
End Module
