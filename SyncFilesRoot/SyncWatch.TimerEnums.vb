' Defines the timer event and alarm kinds that SPITimer and SyncWatch use to tag their timers.
Imports System.Timers
Imports SyncObjSecurityLib.SyncObjSecurity
Imports SyncSQLDBLib
Imports SyncFilesRoot.JobItemsSet

Namespace SyncFilesRoot
Partial Class SyncWatch

    Public Enum EnumTimerEvents
        TimerEvent = 1
        AlarmEvent = 2
    End Enum

    Public Enum EnumTimerAlarms
        AlarmIntervalStarts = 1
        AlarmIntervalEnds = 2
        AlarmMonitorRetry = 3
        ''' <summary>
        ''' Equals the number of alarm kinds above.
        ''' </summary>
        AlarmEnumCount = 3
    End Enum


End Class
End Namespace
