' Shared progress figures: a fixed overhead of 4800 bytes per file, 100 bytes per scan, and
' progress levels job, step and task numbered from 1.
Option Strict On
Option Explicit On

Namespace SyncFilesRoot
    Friend Module MSPISyncProgress
        Private Const ModuleName As String = "MSPISyncProgress"

        Public Const FileOvhdInBytes As Integer = 4800
        '---------------------------------------------------------
        Public Const ScanOverheadBytes As Integer = 100
        '---------------------------------------------------------

        Public Enum ProgressTypes
            eJob = 1
            estep
            eTask
        End Enum

    End Module
End Namespace
