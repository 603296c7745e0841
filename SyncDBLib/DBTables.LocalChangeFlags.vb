' The flag bits and the server row's names that 024
' SyncEndpoint uses when it mirrors a master's configuration into its local database. The repo
' gives no values for these bits: the values are ours, bits that no other flag of the same
' columns in the repo uses.
Partial Public Class DBTables
    ''' <summary>Bits of a relation's (RelationRoots) and a root path's (RootPaths) Flags.</summary>
    <Flags> Public Enum DesktopFolderFlags As Integer
        ''' <summary>A root path changed here that goes back to the master (value is ours).</summary>
        SetAsChanged = &H1000000
        ''' <summary>The relation is new here: all its files are scanned (value is ours).</summary>
        JobOrRelationNeedsFullScan = &H2000000
        ''' <summary>The relation's stored files are to be reorganised (kept locally; value is ours).</summary>
        JobNeedsReorg = &H4000000
        ''' <summary>The relation's root paths or rules changed: its root paths are scanned again (kept locally; value is ours).</summary>
        JobNeedsRootPathScan = &H8000000
    End Enum

    ''' <summary>Bits of a root path's (RootPaths) Flags.</summary>
    <Flags> Public Enum RootPathFlags As Integer
        ''' <summary>The root path is new or changed here (kept locally; value is ours).</summary>
        RootPathChanged = &H800000
    End Enum

    Partial Public Class RootPathsDataTable
        ''' <summary>
        ''' The database keys root paths by RootPathId, a column this table holds only once a fill
        ''' has brought it from the database (the data set keys them by relation and root number):
        ''' a new row then gets a new id, as the database would give it.
        ''' </summary>
        Public Overrides Sub EndInit()
            MyBase.EndInit()
            AddHandler TableNewRow, Sub(sender, e) If Columns.Contains("RootPathId") Then e.Row("RootPathId") = Guid.NewGuid
        End Sub
    End Class

    Partial Public Class ServersRow
        ''' <summary>The server's type (SV_Type), as 019's server item names it.</summary>
        Public ReadOnly Property ServerType As Integer
            Get
                Return SV_Type
            End Get
        End Property

        ''' <summary>The database the row belongs to: its DatabaseGUID control item ("" when it has none).</summary>
        Public ReadOnly Property DBGuid As String
            Get
                Dim Control As MELRADEX_ControlRow = CType(Table.DataSet, DBTables).MELRADEX_Control.FindByItemName("DatabaseGUID")
                If Control Is Nothing OrElse Control.IsStringValueNull Then Return ""
                Return Control.StringValue
            End Get
        End Property
    End Class
End Class
