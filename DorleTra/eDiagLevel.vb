''' <summary>
''' Bits of MELRADEXLog.DetailLevel that ask the log for more detail (only those the code reads).
''' </summary>
<Flags>
Public Enum eDiagLevel
    ''' <summary>The SQL the entity contexts send; EntityHelper also lists each save's changes for it.</summary>
    detlDBCommands = 65536
End Enum
