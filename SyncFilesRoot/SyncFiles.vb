Namespace SyncFilesRoot
    Partial Module SyncFiles
        ''' <summary>
        ''' Name of this module, reported in its error messages.
        ''' </summary>
        Private Const ModuleName As String = "SyncFiles"

        'Cascaded Variables
        Private m_SourceSecurityError As Boolean
        Private m_GeneratedRename As Boolean 'A previous rename operation was successful
    End Module
End Namespace
