Imports System.Runtime.InteropServices

' The user32 call with which 024's window asks whether
' Windows is shutting down, as Windows defines it.
Namespace Global.PelneVex
Partial Public Class WinAPIs
  ''' <summary>The GetSystemMetrics index that the code names, with Windows' value.</summary>
  Public Enum SystemMetricsRequest As Integer
    SM_SHUTTINGDOWN = &H2000
  End Enum

  <DllImport("user32.dll")> Public Shared Function GetSystemMetrics(nIndex As SystemMetricsRequest) As Integer
  End Function
End Class
End Namespace
